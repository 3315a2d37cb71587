/*
 * Shows drawing items (images, rectangles, cursor lines) over a user coordinate space that is
 * zoomed and panned inside the client area. A base rectangle in user units (userX, userY, userW,
 * userH) and a base aspect ratio are set from a base image or directly. CalcBounds turns client
 * size, zoom and aspect into the pixel size of the whole base and its pixel offset, and every
 * user-to-pixel conversion reads those fields. Items are painted in ascending key order, and item
 * changes, resizes, zooming and left-button drags recalculate or repaint.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows.Forms;

namespace CustomControls
{
    public class PictureBoxExEx : PictureBox
    {
        public bool ZoomRatioVisible { get; set; } = false;
        public bool CoordinateVisible { get; set; } = false;
        public bool MoveCancel { get; set; } = false;
        public bool InvertYCoord { get; set; } = false;

        /// <summary>
        /// Pan ratio that centres the base: at 0.0 its left or top edge sits on the client edge, at
        /// 1.0 its right or bottom edge does.
        /// </summary>
        private const double centerRatio = 0.5;
        private int clientW { get { return this.ClientSize.Width; } }
        private int clientH { get { return this.ClientSize.Height; } }

        private readonly DrawingItemCollection drawingItems = new DrawingItemCollection();
        /// <summary>
        /// Count of paints, only written to debug output; it wraps to 0 instead of overflowing.
        /// </summary>
        private long drawn = 0;
        private Point lastLocation = Point.Empty;
        /// <summary>
        /// Zoom factor relative to the fit-to-client size, so 1.0 fits the whole base inside the
        /// client.
        /// </summary>
        private double userRatio = 1.0;
        /// <summary>
        /// Pan position per axis within 0..1, kept by ClampRatio; stored as a ratio so zooming or
        /// resizing keeps the relative pan.
        /// </summary>
        private double offsetRatioX = centerRatio;
        private double offsetRatioY = centerRatio;
        /// <summary>
        /// Sentinel origin and size in effect until a base is set; Clear restores them.
        /// </summary>
        private int userX = short.MaxValue;
        private int userY = short.MaxValue;
        private int userW = short.MinValue;
        private int userH = short.MinValue;

        private UnitType unit;
        /// <summary>
        /// Pixel size of the whole base at the current zoom, and the client-pixel position of its
        /// top-left corner; only CalcBounds sets them.
        /// </summary>
        private int virtualWholePixelW;
        private int virtualWholePixelH;
        private int offsetPixelX;
        private int offsetPixelY;
        /// <summary>
        /// User units per screen pixel, e.g. userW 8000 over a virtual width of 400 px gives 20.
        /// </summary>
        private double userWperPixel { get { return (double)userW / virtualWholePixelW; } }
        private double userHperPixel { get { return (double)userH / virtualWholePixelH; } }
        /// <summary>
        /// Width over height of the base, which CalcBounds uses to decide which client side limits
        /// the fit.
        /// </summary>
        private double baseAspectRatio = 1.0;

        /// <summary>
        /// A missing key throws the dictionary's KeyNotFoundException.
        /// </summary>
        public DrawingItem this[int zindex] { get { return drawingItems[zindex]; } }
        public int Count { get { return drawingItems?.Count ?? 0; } }
        public double ZoomRatio
        {
            get
            {
                return this.userRatio;
            }
            set
            {
                // No range check here; the new zoom goes through CalcBounds, which keeps the
                // current pan ratios.
                this.userRatio = value;
                this.CalcBounds();
                this.Invalidate();
            }
        }

        public PictureBoxExEx()
        {
            this.DoubleBuffered = true;
            // Any property change on a held item, relayed by the collection, schedules a repaint.
            drawingItems.PropertyChanged += delegate { this.Invalidate(); };
            this.Clear();
        }

        /// <summary>
        /// Adds an item to the list of drawing items with z-index.
        /// </summary>
        public void Add(int zindex, DrawingItem item, bool zbase = false)
        {
            // An existing key is removed first because the underlying dictionary throws on a
            // duplicate key; removing also detaches the old item's event.
            if (drawingItems.Keys.Contains(zindex))
            {
                this.Remove(zindex);
            }
            // Only an image item can become the base; its position and size define the user
            // rectangle before it is added.
            if (zbase && item.Type == DrawingType.Image)
            {
                SetBaseParameters(item);
            }
            drawingItems.Add(zindex, item);
            this.Invalidate();
        }

        /// <summary>
        /// Removes a drawing item with z-index from the list of drawing items.
        /// </summary>
        public void Remove(int zindex)
        {
            if (drawingItems.Keys.Contains(zindex))
            {
                drawingItems.Remove(zindex);
                this.Invalidate();
            }
        }

        public void Remove(params int[] zindexes)
        {
            foreach (int zindex in zindexes)
            {
                this.Remove(zindex);
            }
        }

        public void RemoveFrom(int startIndex)
        {
            // Keys are collected first because removing from the dictionary while enumerating its
            // keys would invalidate the enumerator.
            List<int> remove = new List<int>();
            foreach (int key in drawingItems.Keys)
            {
                if (startIndex <= key)
                {
                    remove.Add(key);
                }
            }
            foreach (int key in remove)
            {
                this.Remove(key);
            }
        }

        public bool ContainsKey(int zindex)
        {
            return drawingItems.ContainsKey(zindex);
        }

        /// <summary>
        /// Clears the list of collection.
        /// </summary>
        public void Clear()
        {
            // The zoom, pan ratios, unit and base aspect ratio keep their values.
            drawingItems.Clear();
            userX = short.MaxValue;
            userY = short.MaxValue;
            userW = short.MinValue;
            userH = short.MinValue;
            this.Invalidate();
        }

        public int PbXtoUserX(int value)
        {
            // Example: userX 0, offsetPixelX 0 and 20 units per pixel map pixel 100 to user 2000;
            // the cast truncates toward zero.
            return userX + (int)((value - offsetPixelX) * userWperPixel);
        }
        public int PbYtoUserY(int value)
        {
            // With InvertYCoord the user Y axis points up, so pixels are measured down from the
            // top user value userY + userH.
            if (this.InvertYCoord)
            {
                return userY + userH - (int)((value - offsetPixelY) * userHperPixel);
            }
            else return userY + (int)((value - offsetPixelY) * userHperPixel);
        }
        public int PbWtoUserW(int value) { return (int)(value * userWperPixel); }
        public int PbHtoUserH(int value) { return (int)(value * userHperPixel); }
        /// <summary>
        /// Inverse of PbXtoUserX: user 2000 with userX 0 and 20 units per pixel gives pixel 100
        /// plus the offset.
        /// </summary>
        public int UserXtoPbX(int value) { return (int)((value - userX) / userWperPixel) + offsetPixelX; }
        public int UserYtoPbY(int value)
        {
            if (this.InvertYCoord)
            {
                return (int)((userY + userH - value) / userHperPixel) + offsetPixelY;
            }
            else return (int)((value - userY) / userHperPixel) + offsetPixelY;
        }
        public int UserWtoPixel(int value) { return (int)(value / userWperPixel); }
        public int UserHtoPixel(int value) { return (int)(value / userHperPixel); }
        public int UservalueFromPixel(int pixel)
        {
            // The coarser of the two axis scales is used, e.g. 20 and 25 units per pixel turn 5
            // pixels into 125 units.
            double max = Math.Max(userWperPixel, userHperPixel);
            return (int)(max * pixel);
        }

        #region event handlers
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // While MoveCancel is set, the last drag point is kept, not cleared.
            if (this.MoveCancel)
            {
                return;
            }
            else if ((e.Button & MouseButtons.Left) == MouseButtons.Left)
            {
                // Point.Empty marks that there is no previous drag point, so the first move of a
                // drag only records its location.
                if (!lastLocation.IsEmpty)
                {
                    this.MoveByPixel(e.Location.X - lastLocation.X, e.Location.Y - lastLocation.Y);
                }
                lastLocation = e.Location;
            }
            else
            {
                // Moving without the left button ends the drag, so the next press starts fresh.
                lastLocation = Point.Empty;
            }
        }

        public void MoveByPixel(int dx, int dy)
        {
            double ratioX = centerRatio;
            double ratioY = centerRatio;
            // Panning happens only along an axis where the base is larger than the client;
            // otherwise that axis recentres. Dividing by the negative overflow makes the image
            // follow the mouse: client 400, virtual 800, ratio 0.5 and dx 40 give 0.5 + 40 / -400
            // = 0.4, so offsetPixelX goes from -200 to -160, 40 pixels right.
            if (clientW < virtualWholePixelW)
                ratioX = ClampRatio(offsetRatioX + (double)dx / (clientW - virtualWholePixelW));
            if (clientH < virtualWholePixelH)
                ratioY = ClampRatio(offsetRatioY + (double)dy / (clientH - virtualWholePixelH));

            offsetRatioX = ratioX;
            offsetRatioY = ratioY;
            CalcBounds();
            this.Invalidate();
        }

        /// <summary>
        /// パラメータを取り出します
        /// </summary>
        private void SetBaseParameters(DrawingItem item)
        {
            // Nothing changes unless the item is an image drawer holding an image.
            if (item == null || item.Type != DrawingType.Image) return;
            var img = item as ImageDrawer;
            if (img.Image == null) return;

            unit = img.Unit;
            userX = item.Location.X;
            userY = item.Location.Y;
            userW = item.Size.Width;
            userH = item.Size.Height;
            Size size = img.Image.Size;

            // The aspect comes from the image's pixel size, not the item's user size; an 800 x 400
            // image gives 2.0.
            baseAspectRatio = (float)size.Width / size.Height;
            CalcBounds();
        }

        /// <summary>
        /// パラメータを設定します
        /// </summary>
        public void SetBaseParameters(int x, int y, int w, int h)
        {
            // Unlike the image overload, this sets the unit to mm and takes the aspect from the
            // user width and height.
            unit = UnitType.mm;
            userX = x;
            userY = y;
            userW = w;
            userH = h;
            baseAspectRatio = (float)w / h;
            CalcBounds();
        }

        /// <summary>
        /// パラメータを取り出します
        /// </summary>
        public void GetBaseParameters(out int x, out int y, out int w, out int h)
        {
            x = userX;
            y = userY;
            w = userW;
            h = userH;
        }

        protected override void OnResize(EventArgs e)
        {
            // Both resize notifications recompute bounds, so pan offsets and scales match the new
            // client size before the repaint.
            this.CalcBounds();
            this.Invalidate();
            base.OnResize(e);
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            this.CalcBounds();
            this.Invalidate();
            base.OnSizeChanged(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Stopwatch sw = Stopwatch.StartNew();
            Graphics g = e.Graphics;
            try
            {
                int pbx, pby, pbw, pbh;
                // SortedDictionary values enumerate in ascending key order, so items with larger
                // keys are drawn last and appear on top.
                foreach (DrawingItem item in drawingItems.Values)
                {
                    if (!item.Visible)
                    {
                        continue;
                    }
                    pbx = this.UserXtoPbX(item.Location.X);
                    pby = this.UserYtoPbY(item.Location.Y);
                    pbw = this.UserWtoPixel(item.Size.Width);
                    pbh = this.UserHtoPixel(item.Size.Height);

                    switch (item.Type)
                    {
                        case DrawingType.Image:
                            // A clone is drawn so the flip below changes only this copy, never the
                            // item's image; the clone is disposed after drawing.
                            Image img = (item as ImageDrawer).Image.Clone() as Image;
                            if (img == null)
                            {
                                break;
                            }
                            ImageAttributes ia = new ImageAttributes();
                            ColorMatrix ma = new ColorMatrix();
                            ma.Matrix00 = 1f;
                            ma.Matrix11 = 1f;
                            ma.Matrix22 = 1f;
                            // Matrix33 scales the alpha channel, so Transparency 0.5 halves each
                            // pixel's opacity while the other diagonal entries keep the colours
                            // unchanged.
                            ma.Matrix33 = item.Transparency;
                            ma.Matrix44 = 1f;
                            ia.SetColorMatrix(ma);
                            // With inverted Y the item's top edge on screen is its largest user Y,
                            // and Rotate180FlipX equals a vertical flip of the copy.
                            if (this.InvertYCoord)
                            {
                                pby = this.UserYtoPbY(item.Location.Y + item.Size.Height);
                                img.RotateFlip(RotateFlipType.Rotate180FlipX);
                            }
                            int srcX, srcY, srcW, srcH, posX, posY, posW, posH;
                            // When the scaled image is wider than the client, only the visible
                            // slice is copied: an 800 px image scaled to pbw 800 at pbx -200 in a
                            // 400 px client takes source columns 200 to 600 and draws them at
                            // 0..400.
                            if (clientW < pbw)
                            {
                                srcX = (int)((double)img.Width / pbw * (0 - pbx));
                                srcW = (int)((double)img.Width / pbw * clientW);
                                posX = 0;
                                posW = clientW;
                            }
                            else
                            {
                                srcX = 0;
                                srcW = img.Width;
                                posX = pbx;
                                posW = pbw;
                            }
                            // Same cropping vertically, using the possibly inverted pby.
                            if (clientH < pbh)
                            {
                                srcY = (int)((double)img.Height / pbh * (0 - pby));
                                srcH = (int)((double)img.Height / pbh * clientH);
                                posY = 0;
                                posH = clientH;
                            }
                            else
                            {
                                srcY = 0;
                                srcH = img.Height;
                                posY = pby;
                                posH = pbh;
                            }
                            Rectangle pos = new Rectangle(posX, posY, posW, posH);
                            g.DrawImage(img, pos, srcX, srcY, srcW, srcH, GraphicsUnit.Pixel, ia);
                            ia.Dispose();
                            img.Dispose();
                            break;
                        case DrawingType.Area:
                            AreaDrawer area = item as AreaDrawer;
                            Rectangle clientRect = this.ClientRectangle;
                            // With inverted Y the rectangle's top on screen comes from its upper
                            // user edge, Location.Y + Height.
                            if (this.InvertYCoord)
                            {
                                pby = this.UserYtoPbY(item.Location.Y + item.Size.Height);
                            }
                            Rectangle r = new Rectangle(pbx, pby, pbw, pbh);
                            // The non-short-circuit | tests all four corners, then the overlap, so
                            // a rectangle that encloses or crosses the client is drawn too.
                            if (clientRect.Contains(r.Left, r.Top)
                                | clientRect.Contains(r.Left, r.Bottom)
                                | clientRect.Contains(r.Right, r.Top)
                                | clientRect.Contains(r.Right, r.Bottom)
                                | clientRect.IntersectsWith(r))
                            {
                                // The half-transparent fill is drawn after the outline, over its
                                // inner part.
                                g.DrawRectangle(area.Pen, r);
                                g.FillRectangle(area.Brush, r);
                            }
                            break;
                        case DrawingType.Cursor:
                            CursorDrawer cur = item as CursorDrawer;
                            // XOnly draws only the vertical line at pbx and YOnly only the
                            // horizontal line at pby; Both draws the two lines across the whole
                            // client.
                            if (cur.Direction != CursorDirection.XOnly)
                            {
                                g.DrawLine(cur.Pen, 0, pby, clientW, pby);
                            }
                            if (cur.Direction != CursorDirection.YOnly)
                            {
                                g.DrawLine(cur.Pen, pbx, 0, pbx, clientH);
                            }
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
            // An exception while drawing items ends the item pass for this paint, but the overlays
            // and the base paint below still run.
            PaintZoomRatio(e.Graphics);
            PaintCoordinate(e.Graphics);
            base.OnPaint(e);
            if (drawn < long.MaxValue) drawn++; else drawn = 0;
            Debug.WriteLine("PictureBox OnPaint {0}ms, drawin:{1}times", sw.ElapsedMilliseconds, drawn);
        }

        protected virtual void PaintZoomRatio(Graphics g)
        {
            // Draws the zoom as a percentage, 1.5 shown as 150%, in the bottom-right corner over a
            // half-transparent window-colour box.
            if (!ZoomRatioVisible) return;
            if (g == null) return;

            Color bg = Color.FromArgb(128, SystemColors.Window);
            Color fg = Color.FromArgb(255, SystemColors.ControlText);
            // 描画環境準備
            using (SolidBrush fBrush = new SolidBrush(bg))
            using (SolidBrush tBrush = new SolidBrush(fg))
            {
                string text = this.ZoomRatio.ToString("0%");
                SizeF textSize = g.MeasureString(text, this.Font);
                float x = this.Width - textSize.Width;
                float y = this.Height - textSize.Height;
                g.FillRectangle(fBrush, x, y, textSize.Width, textSize.Height);
                g.DrawString(text, this.Font, tBrush, x, y);
            }
        }

        protected virtual void PaintCoordinate(Graphics g)
        {
            if (!CoordinateVisible) return;
            if (g == null) return;

            Color bg = Color.FromArgb(128, SystemColors.Window);
            Color fg = Color.FromArgb(255, SystemColors.ControlText);
            using (SolidBrush fBrush = new SolidBrush(bg))
            using (SolidBrush tBrush = new SolidBrush(fg))
            {
                // Uses the mouse position at paint time, so the readout changes only when the
                // control repaints.
                Point location = this.PointToClient(MousePosition);
                int ux = this.PbXtoUserX(location.X);
                int uy = this.PbYtoUserY(location.Y);
                // DrawingUnit.Format appends the unit name, and with mm divides the value by 1000.
                string uxFormat = DrawingUnit.Format(unit, ux);
                string uyFormat = DrawingUnit.Format(unit, uy);
                string text = string.Format("({0}, {1})", uxFormat, uyFormat);
                SizeF textSize = g.MeasureString(text, this.Font);
                int x = 0;
                float y = this.Height - textSize.Height;
                g.FillRectangle(fBrush, x, y, textSize.Width, textSize.Height);
                g.DrawString(text, this.Font, tBrush, x, y);
            }
        }
        #endregion

        /// <summary>
        /// Fits the base to the client along the tighter side, then scales by zoom. Example: a
        /// client of 400 x 300 (aspect 1.33) and a base aspect of 2.0 fit by width, so ratio 1
        /// gives 400 x 200 with centred offsets 0 and 50, and ratio 2 gives 800 x 400 with offsets
        /// -200 and -50.
        /// </summary>
        private void CalcBounds()
        {
            double ratio = this.userRatio;
            int clientWidth = this.ClientSize.Width;
            int clientHeight = this.ClientSize.Height;
            double pbAspectRatio = (double)clientWidth / clientHeight;
            if (pbAspectRatio < baseAspectRatio)
            {
                this.virtualWholePixelW = (int)(clientWidth * ratio);
                this.virtualWholePixelH = (int)(clientWidth * ratio / baseAspectRatio);
            }
            else
            {
                this.virtualWholePixelH = (int)(clientHeight * ratio);
                this.virtualWholePixelW = (int)(clientHeight * ratio * baseAspectRatio);
            }
            // A negative difference means the base overflows the client; the offset is then
            // negative, and the pan ratio sets how far the base is shifted.
            this.offsetPixelX = (int)((clientWidth - virtualWholePixelW) * this.offsetRatioX);
            this.offsetPixelY = (int)((clientHeight - virtualWholePixelH) * this.offsetRatioY);
        }

        /// <summary>
        /// 指定された矩形をピクチャボックスに収まるようズームし中央に配置します
        /// </summary>
        public double AdjustArea(int x, int y, int w, int h)
        {
            // Example: a client of 400 x 300 at 20 units per pixel and an area of 2000 x 3000 give
            // 100 x 150 pixels, needing factors 4 and 2; the smaller, 2, multiplies the zoom so
            // the whole area fits, capped at 5.0.
            try
            {
                // ユーザーサイズを画素サイズに変換
                double rw = w / this.userWperPixel;
                double rh = h / this.userHperPixel;
                // 画素サイズにおいて必要なズーム率を計算
                double rx = clientW / rw;
                double ry = clientH / rh;
                double minRate = Math.Min(rx, ry);
                double newUserRatio = this.userRatio * minRate;
                this.ZoomRatio = 5.0 < newUserRatio ? 5.0 : newUserRatio;
                // 指定された矩形の中心座標を取得
                int areaCenterX = x + w / 2;
                int areaCenterY = y + h / 2;
                int baseCenterX = this.userX + (this.userW / 2); // ベースイメージの中央座標
                int baseCenterY = this.userY + (this.userH / 2); // ベースイメージの中央座標
                // The distance between base and area centres is converted with the scales of the
                // new zoom, since setting ZoomRatio already ran CalcBounds; integer halving
                // truncates.
                int dx = baseCenterX - areaCenterX;
                int dy = baseCenterY - areaCenterY;
                if (this.InvertYCoord)
                {
                    // With inverted Y a larger user Y is higher on screen, so the vertical shift
                    // changes sign.
                    dy = -dy;
                }   
                int pixelX = (int)(dx / this.userWperPixel);
                int pixelY = (int)(dy / this.userHperPixel);
                // ピクチャボックスを中央へ配置
                this.offsetRatioX = centerRatio;
                this.offsetRatioY = centerRatio;
                // Panning starts from the centre set just above; ClampRatio can stop short of
                // centring an area that lies near an edge of the base.
                MoveByPixel(pixelX, pixelY);

                return this.userRatio;
            }
            catch (Exception)
            {
                // Any failure returns double.MinValue in place of a zoom.
                return double.MinValue;
            }
        }

        internal static double ClampRatio(double r)
        {
            // Keeps a pan ratio within 0..1, e.g. -0.2 becomes 0.0 and 1.3 becomes 1.0, so an
            // overflowing base never slides past a client edge.
            if (r < 0.0) return 0.0;
            else if (1.0 < r) return 1.0;
            return r;
        }
    }

    public static class DrawingUnit
    {
        public static string Format(UnitType unit, int value, string format = null)
        {
            string s;
            // A null format yields a null length, and the lifted comparison is then false, so null
            // and empty formats both fall through.
            if (0 < format?.Length)
            {
                s = value.ToString(format);
            }
            else if (unit != UnitType.mm)
            {
                s = value.ToString();
            }
            else
            {
                // Example: unit mm and value 12340 give 12.3, and the suffix makes 12.3mm; the
                // decimal separator follows the current culture.
                s = ((decimal)value / 1000).ToString(DefaultMilliFormat);
            }
            s += unit.ToString();
            return s;
        }

        private const string DefaultMilliFormat = "0.0";
    }

    public abstract class PropertyChangedEventBase
    {
        /// <summary>
        /// When false, OnPropertyChanged returns without raising, so owners can change properties
        /// or deactivate areas silently.
        /// </summary>
        public bool EnableEvent { get; set; } = true;
        public event EventHandler PropertyChanged;

        protected PropertyChangedEventBase()
        {
        }

        /// <summary>
        /// Lets callers raise a change notification without setting a property; EnableEvent still
        /// applies.
        /// </summary>
        public void RaiseEvent() => this.OnPropertyChanged();
        protected void OnPropertyChanged() => this.OnPropertyChanged(EventArgs.Empty);

        protected virtual void OnPropertyChanged(EventArgs e)
        {
            if (!this.EnableEvent)
            {
                return;
            }
            this.PropertyChanged?.Invoke(this, e);
        }
    };

    public enum DrawingType
    {
        Image = 0,
        Cursor = 1,
        Area = 2,
    }

    public enum UnitType
    {
        px = 0,
        um = 1,
        mm = 2,
    }

    public abstract class DrawingItem : PropertyChangedEventBase
    {
        private Point _location = Point.Empty; // 画像開始 (x,y)
        private Size _size;
        private bool _visible = true;
        private float _transparency = 1.0f;

        public abstract DrawingType Type { get; }
        public Point Location
        {
            get { return _location; }
            // Every setter raises the event, even when the value is unchanged.
            set { _location = value; this.OnPropertyChanged(); }
        }

        public virtual Size Size
        {
            get { return _size; }
            set { _size = value; this.OnPropertyChanged(); }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; this.OnPropertyChanged(); }
        }

        public float Transparency
        {
            get { return _transparency; }
            set { _transparency = value; this.OnPropertyChanged(); }
        }
    };

    public enum CursorDirection
    {
        Both = 0,
        XOnly = 1,
        YOnly = 2,
    }

    public class CursorDrawer : DrawingItem
    {
        private int _width = 1;
        private Color _color;
        private DashStyle _dashStyle = DashStyle.Dash;
        private PenAlignment _penAlignment = PenAlignment.Inset;

        public override DrawingType Type { get { return DrawingType.Cursor; } }

        public int Width
        {
            get { return _width; }
            set { _width = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public DashStyle DashStyle
        {
            get { return _dashStyle; }
            set { _dashStyle = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public PenAlignment PenAlignment
        {
            get { return _penAlignment; }
            set { _penAlignment = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public Color Color
        {
            get { return _color; }
            set { _color = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public Pen Pen { get; private set; }

        /// <summary>
        /// A plain property: changing it raises no event and rebuilds no pen.
        /// </summary>
        public CursorDirection Direction { get; set; }

        public CursorDrawer()
        {
            this.CreatePen();
        }

        public CursorDrawer(Color color)
        {
            _color = color;
            this.CreatePen();
        }

        public CursorDrawer(Color color, CursorDirection direction)
            : this(color)
        {
            this.Direction = direction;
        }

        /// <summary>
        /// Every pen-affecting setter rebuilds the pen, disposing the old one first.
        /// </summary>
        private void CreatePen()
        {
            if (this.Pen != null)
            {
                this.Pen.Dispose();
                this.Pen = null;
            }

            this.Pen = new Pen(_color, _width);
            this.Pen.DashStyle = _dashStyle;
            this.Pen.Alignment = _penAlignment;
        }
    };

    public class AreaDrawer : DrawingItem
    {
        private const int ActiveBold = 2;
        private const int InactiveBold = 1;

        protected bool _active;
        protected bool _editting;
        protected Color _color;
        protected Size _size;

        public override DrawingType Type { get { return DrawingType.Area; } }

        public Pen Pen { get; protected set; }
        public Brush Brush { get; protected set; }

        public bool Active
        {
            get { return _active; }
            set { _active = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public bool Editting
        {
            get { return _editting; }
            set { _editting = value; this.CreatePen(); this.OnPropertyChanged(); }
        }

        public Color Color
        {
            get { return _color; }
            set
            {
                _color = value;
                if (Brush != null)
                {
                    this.Brush.Dispose();
                    this.Brush = null;
                }
                // The fill uses half of the colour's alpha, e.g. 255 becomes 127, so items beneath
                // stay visible.
                this.Brush = new SolidBrush(Color.FromArgb(value.A / 2, value));
                this.CreatePen();
                this.OnPropertyChanged();
            }
        }

        protected void CreatePen()
        {
            if (this.Pen != null)
            {
                this.Pen.Dispose();
                this.Pen = null;
            }

            // Active areas get a 2-pixel outline and others 1 pixel; editing areas are dashed.
            this.Pen = new Pen(_color, _active ? ActiveBold : InactiveBold);
            this.Pen.DashStyle = _editting ? DashStyle.Dash : DashStyle.Solid;
        }

        public AreaDrawer(Point location, Size size, Color color, bool active, bool editting)
        {
            // The flags are stored before the Color setter runs because it builds the pen from
            // them; events stay off until all properties are set.
            _active = active;
            _editting = editting;
            this.EnableEvent = false;
            this.Location = location;
            this.Size = size;
            this.Color = color;
            this.EnableEvent = true;
        }
    };

    public class ImageDrawer : DrawingItem
    {
        public readonly Image Image;
        public readonly UnitType Unit;

        public override DrawingType Type { get { return DrawingType.Image; } }
        public override Size Size
        {
            get
            {
                return base.Size;
            }
            set
            {
                // A non-positive width or height falls back to the image's pixel size at the
                // origin, and the location change raises no event.
                if (value.Width <= 0 || value.Height <= 0)
                {
                    this.EnableEvent = false;
                    this.Location = Point.Empty;
                    this.EnableEvent = true;
                    base.Size = new Size(Image.Width, Image.Height);
                }
                else
                {
                    base.Size = value;
                }
            }
        }

        public ImageDrawer(Image image, Point location, Size size)
        {
            this.Image = image ?? throw new ArgumentNullException("image");
            this.EnableEvent = false;
            this.Location = location;
            this.Size = size;
            this.EnableEvent = true;
            // Only a size of exactly 0 x 0 gives px; any other size gives mm, even a negative one
            // that the setter replaced with the pixel size.
            this.Unit = size.IsEmpty ? UnitType.px : UnitType.mm;
        }
    };
}
