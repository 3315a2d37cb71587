/*
 * Pairs an XY rectangle with an Image so the picture carries its placement. Disposing the object
 * releases the image and clears the reference.
 */
using System;
using System.Drawing;

namespace WM7x00Data
{
    /// <summary>
    /// 写真情報
    /// </summary>
    [Serializable]
    public class PhotoInfo : SizeXY, IDisposable
    {
        #region プロパティ
        /// <summary> 写真 </summary>
        public Image Image { get; set; }
        #endregion

        #region コンストラクタ
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public PhotoInfo() { }
        #endregion

        #region IDisposable Support
        /// <summary>
        /// Dispose済みか否かを確認
        /// </summary>
        private bool disposedValue = false;

        /// <summary>
        /// ディスポーザブル パターンを実装出来るように仮想メソッドを提供する
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // disposedValue turns repeated Dispose calls into no-ops.
            if (!disposedValue)
            {
                if (disposing)
                {
                    // The image is disposed only on the explicit Dispose path.
                    Image?.Dispose();
                }
                // The reference is cleared on either path so the image is no longer reachable.
                Image = null;
                disposedValue = true;
            }
        }

        /// <summary>
        /// このコードは、破棄可能なパターンを正しく実装できるように追加されました。
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
