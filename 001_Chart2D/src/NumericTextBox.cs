/*
 * A text box that holds a decimal value kept between Minimum and Maximum. Typing is limited to
 * digits, a minus sign in an empty box, a first decimal point and backspace. Paste messages are
 * dropped, and outside sets of Text or ImeMode are ignored. The Value getter parses the shown text
 * each time, while the setter clamps the value, writes base.Text and raises ValueChanged. Enter
 * and loss of focus both commit the value by assigning Value to itself, which rewrites the text
 * and fires the event.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace Chart2D
{
	/// <summary>
	/// 数値専用のテキストボックス。
	/// </summary>
	internal class NumericTextBox : TextBox
	{
		/// <summary>
		/// 入力可能な最大文字数。
		/// </summary>
		private const ushort MAX_DIGIT_LENGTH = 28;

		/// <summary>
		/// 貼り付けのウィンドウメッセージ。
		/// </summary>
		private const int WM_PASTE = 0x0302;


		/// <summary>
		/// 値変更時のイベント。
		/// </summary>
		public event EventHandler ValueChanged;


		#region 値のセット
		/// <summary>
		/// 設定可能な最小値。
		/// </summary>
		decimal _minimum = -GetInternalMaximum();

		/// <summary>
		/// 設定可能な最大値。
		/// </summary>
		decimal _maximum = GetInternalMaximum();

		/// <summary>
		/// 設定可能な最小値。
		/// </summary>
		public virtual decimal Minimum
		{
			get { return _minimum; }
			set
			{
				// Clamping to Maximum keeps Minimum at or below Maximum. If the current value is
				// now below the new minimum it is raised, which fires ValueChanged.
				value = Math.Min(value, Maximum);
				_minimum = value;

				if (Value < value) Value = value;
			}
		}

		/// <summary>
		/// 設定可能な最大値。
		/// </summary>
		public virtual decimal Maximum
		{
			get { return _maximum; }
			set
			{
				// Mirrors Minimum: clamping keeps Maximum at or above Minimum, and a current value
				// above the new maximum is lowered.
				value = Math.Max(value, Minimum);
				_maximum = value;

				if (value < Value) Value = value;
			}
		}

		/// <summary>
		/// 最大文字数分の9を並べた内部的な最大値。
		/// </summary>
		/// <returns></returns>
		internal static decimal GetInternalMaximum()
		{
			decimal d = default(decimal);
			// Builds 9, 99, 999 and so on up to 28 nines, the same digit cap that typing enforces,
			// and the result fits in decimal's range.
			for (int i = 0; i < MAX_DIGIT_LENGTH; i++)
				d = d * 10 + 9;
			return d;
		}

		/// <summary>
		/// 値。
		/// 設定時は最小値と最大値の範囲に収められる。
		/// </summary>
		public virtual decimal Value
		{
			get
			{
				decimal v;
				// When the text does not parse, for example when it is empty, "-" or ".", the last
				// successfully parsed value is returned instead.
				if (decimal.TryParse(Text, out v)) _value = v;
				return _value;
			}
			set
			{
				value = Math.Max(value, Minimum);
				value = Math.Min(value, Maximum);

				// The value is written through base.Text because the overridden Text setter
				// discards assignments.
				base.Text = value.ToString();

				// ValueChanged fires on every set, even when the number is unchanged.
				OnValueChanged(EventArgs.Empty);
			}
		}
		/// <summary>
		/// 数値バッファ。
		/// </summary>
		decimal _value;
		#endregion


		/// <summary>
		/// IMEは無効に固定し、外部からの変更は受け付けない。
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		[System.ComponentModel.Browsable(false)]
		public new System.Windows.Forms.ImeMode ImeMode
		{
			get { return base.ImeMode; }
			// Assignments are discarded, so the IME stays disabled as set in the constructor.
			set { }
		}

		/// <summary>
		/// テキストの外部からの設定は無視する。
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		[System.ComponentModel.Browsable(false)]
		public override string Text
		{
			get { return base.Text; }
			set { }
		}

		/// <summary>
		/// 初期化。
		/// </summary>
		public NumericTextBox()
		{
			SetStyle(ControlStyles.SupportsTransparentBackColor, true);

			base.ImeMode = ImeMode.Disable;
			// An empty context menu replaces the default one, which removes its paste command.
			ContextMenu = new ContextMenu();
			TextAlign = HorizontalAlignment.Right;
		}

		[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
		protected override void WndProc(ref Message m)
		{
			// 貼り付けを受け付けない。
			if (m.Msg != WM_PASTE)
				base.WndProc(ref m);
		}


		/// <summary>
		/// [Enter] で値を確定する。<br />
		/// 追加: <c>[UIPermission(SecurityAction.Demand, Window=UIPermissionWindow.AllWindows)]</c>
		/// </summary>
		/// <param name="keyData"></param>
		/// <returns></returns>
		[System.Security.Permissions.UIPermission(System.Security.Permissions.SecurityAction.Demand, Window=System.Security.Permissions.UIPermissionWindow.AllWindows)]
		protected override bool ProcessDialogKey( Keys keyData )
		{
			// Shift+Enter still commits while Ctrl+Enter or Alt+Enter go to the base handler.
			if ( Keys.Enter == ( keyData & Keys.KeyCode ) && ( keyData & (Keys.Control|Keys.Alt) ) == 0 )
			{
				// [Enter] で値を更新
				this.Value = this.Value;
				// Returning true marks Enter as handled.
				return true;
			}
			else
				return base.ProcessDialogKey( keyData );
		}

		/// <summary>
		/// キー入力制限。
		/// </summary>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);

			char keyChar = e.KeyChar;
			// Backspace skips the length check so a full box can still be shortened.
			if (keyChar == '\b')
				return; // バックスペース キー

			// The check runs before the new character is added. With 27 digits typed, a 28th is
			// accepted, and after that every key but backspace is rejected, including minus and
			// point.
			if (!IsAcceptableLength())
				e.Handled = true; // 最大文字数超え
			else if ('0' <= keyChar && keyChar <= '9')
				return; // 数字
			else if (keyChar == '-' && (Text == null || Text.Length == 0))
				return; // はじめのマイナスサイン
			else if (keyChar == '.' && (Text == null || Text.IndexOf('.') < 0))
				return; // はじめの小数点
			else
				e.Handled = true;
		}

		/// <summary>
		/// フォーカスが離れた時に値を修正する。
		/// </summary>
		protected override void OnValidating(System.ComponentModel.CancelEventArgs e)
		{
			base.OnValidating(e);

			// 入力途中の値を確定した値とする。
			Value = Value;
		}


		/// <summary>
		/// 値変更イベントを起こす。
		/// </summary>
		protected virtual void OnValueChanged(EventArgs e)
		{
			if (ValueChanged != null)
				ValueChanged(this, e);
		}

		/// <summary>
		/// テキストが長すぎないかを検証する。
		/// </summary>
		/// <returns>制限内ならtrue</returns>
		private bool IsAcceptableLength()
		{
			if (this.Text == null)
				return true;

			int length = Text.Length;
			// At most one minus and one point are left out of the digit count.
			if (Text.Contains("-"))
				--length;
			if (Text.Contains("."))
				--length;

			return length < MAX_DIGIT_LENGTH;
		}
	}
}
