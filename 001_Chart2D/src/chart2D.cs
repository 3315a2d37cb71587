using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Chart2D
{
	/// <summary>
	/// グラフの種類。
	/// </summary>
	public enum ChartType
	{
		/// <summary>
		/// ブロック区画描画。
		/// </summary>
		Block = 0,

		/// <summary>
		/// 等高線描画。
		/// </summary>
		Contour = 1,
	}

	/// <summary>
	/// グラフの値域。
	/// </summary>
	public interface IChartScale
	{
		/// <summary>
		/// 色の下限値。
		/// </summary>
		double Minimum { get; set; }

		/// <summary>
		/// 色の上限値。
		/// </summary>
		double Maximum { get; set; }

		/// <summary>
		/// 描画範囲の透明度(アルファ)。
		/// </summary>
		Byte Alpha { get; set; }

		/// <summary>
		/// 注視領域を描画する際の分割数。
		/// </summary>
		UInt16 ColorCount { get; set; }

		/// <summary>
		/// 色を保存する配列。
		/// </summary>
		Color[] ColorArray { get; set; }

		/// <summary>
		/// 特定の数値における表示色を取得する。
		/// </summary>
		/// <param name="value">数値。</param>
		Color GetColor( double value );
	}
}
