/*
 * Interactive trace view that keeps a sub-window of the sweep, held both as sweep-point indices
 * and as matching frequencies, or as times in ms when start equals stop (zero span). A transparent
 * overlay takes the mouse input. A press moved within 0.3 s pans the window and the reference
 * level. A press held still longer draws a rectangle that zooms on release, and a double click
 * restores the full sweep. Zone mode draws the whole trace with the window shaded around it;
 * otherwise only the window is stretched across the plot. Pinch gestures and menu dialogs also
 * move the window, and finished changes are reported through Changed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

using SaDisplayLib.Properties;

namespace SaDisplayLib
{
    public class TraceGraph : TraceGraphBasic
    {
        public event SaDisplayEventHandler Changed;

        /// <summary>
        /// Seconds after a press that separate panning (moved sooner) from rectangle zoom (held
        /// still longer); the background task also waits this long before checking the cursor
        /// again.
        /// </summary>
        private const double timeout = 0.3;
        /// <summary>
        /// Set when a drag starts panning and kept until mouse up, so the drag keeps panning and
        /// never turns into a rectangle; mouse up raises Changed when it is set.
        /// </summary>
        private bool movingMode;
        /// <summary>
        /// True when the sweep's start equals its stop; the axis values are then times from 0 to
        /// SWT instead of frequencies. Only the Param setter sets it.
        /// </summary>
        private bool zeroSpan;
        /// <summary>
        /// Transparent PictureBox laid over the whole control that receives the mouse events; its
        /// handlers pass each event to the base On-methods before handling it.
        /// </summary>
        private readonly Control dragControl;
        // ドラッグ中のポイント
        private Point dragStartPoint;
        // ドラッグ開始時間
        private DateTime dragStartTime;
        // ドラッグの大きさ
        private Rectangle dragRectangle;

        // Zoneの移動情報
        private ZoneMoveInfo zoneMoveInfo;

        #region Properties
        /// <summary>
        /// Current window: startHz and stopHz are the values at startIndex and stopIndex, and each
        /// writer recomputes the values from the indices.
        /// </summary>
        private long startHz;
        private long stopHz;
        private int startIndex;
        private int stopIndex;
        #endregion

        /// <summary>
        /// Hold-time wait started by a press; a new one starts only when none exists or the last
        /// one has completed.
        /// </summary>
        private Task task;
        /// <summary>
        /// Finger distance from the previous zoom event; 0 means this gesture has not reported one
        /// yet.
        /// </summary>
        private ulong oldDistance;

        /// <summary>
        /// A non-null value copies its Ref, decides zero span and resets the window to the full
        /// sweep (0..SWT in zero span). It also hides the Start and Stop menu items in zero span
        /// and repaints. A null value is only stored, and the window stays as it was.
        /// </summary>
        public override ICommonSaParam Param
        {
            get
            {
                return base.Param;
            }
            set
            {
                _Param = value;
                if (value != null)
                {
                    _Ref = value.Ref;
                    zeroSpan = (value.StartHz == value.StopHz);
                    if (zeroSpan)
                        SetFreqAxis(0L, (long)value.SWT);
                    else
                        SetFreqAxis(value.StartHz, value.StopHz);
                    BuiltContextMenu.Start.Visible = BuiltContextMenu.Stop.Visible = (!zeroSpan);
                    Refresh();
                }
            }
        }

        /// <summary>
        /// The setter ignores its value, so the menu built in the constructor stays attached; the
        /// property is hidden from the designer and code completion.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override ContextMenuStrip ContextMenuStrip
        {
            get
            {
                return base.ContextMenuStrip;
            }
            set
            {
                // Do Nothing
            }
        }

        /// <summary>
        /// Creates the overlay at the current size, and its four anchors make it follow resizes, so
        /// it keeps covering the control.
        /// </summary>
        public TraceGraph()
        {
            dragControl = new PictureBox();
            dragControl.Parent = this;
            dragControl.SetBounds(0, 0, Width, Height);
            dragControl.Anchor = (AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            dragControl.BackColor = Color.Transparent;
            dragControl.MouseDown += new MouseEventHandler(dragControl_MouseDown);
            dragControl.MouseMove += new MouseEventHandler(dragControl_MouseMove);
            dragControl.MouseUp += new MouseEventHandler(dragControl_MouseUp);
            dragControl.DoubleClick += new EventHandler(dragControl_DoubleClick);
            Controls.Add(dragControl);

            // 紛らわしいから隠す
            // ContextMenuStripを非表示にしてもDockで隠れる
            base.ContextMenuStrip = new BuiltContextMenu();

            // This reads back the menu assigned through the base setter just above; this class's
            // own setter discards values.
            ContextMenuStrip.ItemClicked += new ToolStripItemClickedEventHandler(menu_Clicked);
        }

        /// <summary>
        /// 開始周波数と終了周波数を設定します。軸は開始周波数と終了周波数を含めて最適な値に設定されます。
        /// </summary>
        /// <param name="startFrequency">設定する開始周波数</param>
        /// <param name="stopFrequency">設定する終了周波数</param>
        public void SetFreqAxis(long startFrequency, long stopFrequency)
        {
            // The argument types pick the overload: long values are frequencies, or times in ms in
            // zero span, and are converted here to sweep points; the int overload takes sweep
            // points directly.
            if (Param == null)
            {
                this.startHz = stopHz = startIndex = stopIndex = 0;
            }
            else if (Param.StartHz == Param.StopHz)
            {
                int pts = Param.SweepPoints;
                int swt = Param.SWT;
                // Zero span: the inputs are times taken as a fraction of SWT, and decimal keeps
                // the fraction from truncating.
                Func<decimal, decimal> toRatio = (time) => time / swt;
                // Start rounds up and stop rounds down, so the window shrinks inward to whole
                // points: SWT 1000 with 11 points turns 150..870 into points 2..8, that is
                // 200..800.
                int start = (int)Math.Ceiling(toRatio(startFrequency) * (pts - 1));
                int stop = (int)Math.Floor(toRatio(stopFrequency) * (pts - 1));
                // Two inputs inside one point gap cross over (150 and 180 give 2 and 1), and the
                // swap then selects the two neighbouring points; reversed inputs are also put in
                // order.
                if (stop < start)
                {
                    int peek = start;
                    start = stop;
                    stop = peek;
                }
                // Snaps the stored window to the exact times of the chosen points in integer
                // arithmetic, so results truncate: SWT 1000 with 4 points gives 333 for index 1.
                Func<int, long> toTime = (index) => swt * index / (pts - 1);
                this.startHz = toTime(start);
                this.stopHz = toTime(stop);
                this.startIndex = start;
                this.stopIndex = stop;
            }
            else
            {
                // Fraction of the full sweep span: StartHz maps to 0 and StopHz to 1; the same
                // inward rounding as the zero-span branch follows.
                Func<decimal, decimal> toRatio = freq => (freq - Param.StartHz) / (Param.StopHz - Param.StartHz);
                int pts = Param.SweepPoints;
                int start = (int)Math.Ceiling(toRatio(startFrequency) * (pts - 1));
                int stop = (int)Math.Floor(toRatio(stopFrequency) * (pts - 1));
                if (stop < start)
                {
                    int peek = start;
                    start = stop;
                    stop = peek;
                }
                // Frequency of a point, computed in long with the multiplication before the
                // division, so the value is truncated once at the end.
                Func<int, long> toFreq = (index) => Param.StartHz + (Param.StopHz - Param.StartHz) * index / (pts - 1);
                this.startHz = toFreq(start);
                this.stopHz = toFreq(stop);
                this.startIndex = start;
                this.stopIndex = stop;
            }
        }

        /// <summary>
        /// 開始周波数とストップ周波数を設定します。
        /// </summary>
        /// <param name="startSweepPoint">開始周波数に相当するスイープポイント</param>
        /// <param name="stopSweepPoint">ストップ周波数に相当するスイープポイント</param>
        public void SetFreqAxis(int startSweepPoint, int stopSweepPoint)
        {
            Func<int, long> toValue;
            if (Param == null)
            {
                this.startHz = stopHz = startIndex = stopIndex = 0;
            }
            else
            {
                // Requires 0 <= start <= stop < SweepPoints; start equal to stop is allowed and
                // gives a one-point window.
                if (startSweepPoint < 0 || stopSweepPoint < startSweepPoint)
                {
                    throw new ArgumentOutOfRangeException("startSweepPoint");
                }
                if (stopSweepPoint < startSweepPoint || Param.SweepPoints <= stopSweepPoint)
                {
                    throw new ArgumentOutOfRangeException("stopSweepPoint");
                }
            }
            // The indices are stored as given and the values are recomputed from them; no inward
            // rounding is needed here.
            startIndex = startSweepPoint;
            stopIndex = stopSweepPoint;
            // Uses the same point-to-value mapping as the long overload, chosen by the zeroSpan
            // flag from the Param setter.
            if (zeroSpan)
                toValue = (i) => Param.SWT * i / (Param.SweepPoints - 1);
            else
                toValue = i => Param.StartHz + (Param.StopHz - Param.StartHz) * i / (Param.SweepPoints - 1);
            this.startHz = toValue(startSweepPoint);
            this.stopHz = toValue(stopSweepPoint);
        }

        /// <summary>
        /// Callers pass the window after SetFreqAxis or Moving has snapped it to whole sweep
        /// points.
        /// </summary>
        protected virtual void OnChanged(SaDisplayEventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        protected override void OnGestureBegin(GestureEventArgs e)
        {
            // A new pinch starts without the last one's distance.
            oldDistance = 0;
            base.OnGestureBegin(e);
        }

        /// <summary>
        /// Each zoom step moves both window ends one sweep point inward when the fingers spread and
        /// one point outward when they pinch, however far the fingers moved.
        /// </summary>
        protected override void OnGestureZoom(GestureEventArgs e)
        {
            if (Param == null) return;
            ulong newDistance = e.Distance;
            // The first zoom event of a gesture only records the distance, because OnGestureBegin
            // reset oldDistance to 0.
            if (0 < oldDistance)
            {
                int start = startIndex;
                int stop = stopIndex;
                int changeValue;
                int pts = Param.SweepPoints;
                // An unchanged distance returns early: it leaves oldDistance as it was and skips
                // the base call.
                if (oldDistance < newDistance)
                    changeValue = 1;
                else if (newDistance < oldDistance)
                    changeValue = -1;
                else
                    return;
                start = start + changeValue;
                stop = stop - changeValue;
                // Clamped to the sweep, and ends that cross collapse to their midpoint: start 10
                // and stop 11 zoomed in become 11 and 10, then both 10.
                start = Math.Max(start, 0);
                stop = Math.Min(stop, pts - 1);
                if (stop < start)
                {
                    int c = (start + stop) / 2;
                    start = c;
                    stop = c;
                }
                // int arguments select the sweep-point overload; Changed is raised once in
                // OnGestureEnd, not on each step.
                SetFreqAxis(start, stop);
                Refresh();
            }
            oldDistance = newDistance;
            base.OnGestureZoom(e);
        }

        protected override void OnGestureEnd(GestureEventArgs e)
        {
            // Reports the window reached by the whole pinch once, after the last zoom step.
            OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
            Refresh();
            base.OnGestureEnd(e);
        }

        /// <summary>
        /// Runs on a pool thread and waits until the hold time since the press has passed. It then
        /// replays a left-button move at the cursor on the UI thread. A press held without moving
        /// therefore still reaches the rectangle branch of dragControl_MouseMove and shows its
        /// start mark.
        /// </summary>
        private void TaskMethod()
        {
            // Copied once, so the wait is measured from the press that started this task.
            DateTime startTime = dragStartTime;
            while ((DateTime.Now - startTime).TotalSeconds < timeout)
            {
                System.Threading.Thread.Sleep(1);
            }
            Action method = () =>
            {
                // Cursor position in this control's coordinates; the overlay sits at (0,0) with
                // the same size, so these match its own mouse coordinates.
                Point mousePoint = this.PointToClient(Control.MousePosition);
                // Nothing happens after a release, because MouseMove checks the live button state
                // and the start point that mouse up has cleared.
                dragControl_MouseMove(dragControl, new MouseEventArgs(MouseButtons.Left, 1, mousePoint.X, mousePoint.Y, 0));
            };
            Invoke(method);
        }

        // DragControlのMouseEventHandler 入り口
        private void dragControl_MouseDown(object sender, MouseEventArgs e)
        {
            // Passed on first so base handling and subscribers still see the press.
            base.OnMouseDown(e);
            if ((Control.MouseButtons & MouseButtons.Left) == MouseButtons.Left)
            {
                Rectangle rect = GraphRectangle;  // 外枠
                // Only a press inside the graph frame records a start point; after a press outside
                // it, the point cleared by the last mouse up stays empty and moves do nothing.
                if (rect.X <= e.X && rect.Y <= e.Y && e.X < rect.Right && e.Y < rect.Bottom)
                {
                    dragStartPoint = e.Location;
                    dragStartTime = DateTime.Now;
                    if (BuiltContextMenu.Zone.Checked && Param != null)
                    {
                        // Zone mode stores the sweep point under the cursor and each window end's
                        // distance from it, so Moving can slide the zone at a fixed width.
                        // Example: 11 points and 101 px width put x 50 on point 5, and window 3..7
                        // stores offsets -2 and 2.
                        int pointIndex = e.X * (Param.SweepPoints - 1) / (rect.Width - 1);
                        zoneMoveInfo.offsetStartIndex = startIndex - pointIndex;
                        zoneMoveInfo.offsetStopIndex = stopIndex - pointIndex;
                    }
                }
                // The hold timer starts even for presses outside the frame; a task still running
                // from an earlier press is left to finish and no second one starts.
                if (task == null)
                {
                    task = Task.Factory.StartNew(() => TaskMethod());
                }
                else if (task.IsCompleted)
                {
                    task.Dispose();
                    task = Task.Factory.StartNew(() => TaskMethod());
                }
            }
        }

        private void dragControl_MouseMove(object sender, MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Point start = dragStartPoint;  // 開始点
            Point end = e.Location;        // 現在位置

            //右クリックで移動() 右クリックを押したままコンテキストメニューを前面と背面行き来する操作の結果、左クリック無しでMouseMoveが発生することがあるので対策
            if ((Control.MouseButtons & MouseButtons.Left) == MouseButtons.Left && !start.IsEmpty)
            {
                Rectangle rect = GraphRectangle;
                int minX = rect.X;
                int minY = rect.Y;
                int maxX = rect.Right - 1;
                int maxY = rect.Bottom - 1;
                // Clamps the current point into the frame so a pan or a rectangle stays inside the
                // plot.
                end.X = Math.Max(end.X, minX);
                end.Y = Math.Max(end.Y, minY);
                end.X = Math.Min(end.X, maxX);
                end.Y = Math.Min(end.Y, maxY);
                // A move within 0.3 s of the press pans, and so does any move once panning has
                // begun; otherwise the drag draws a zoom rectangle. Past 0.3 s without panning,
                // movingMode can no longer be set, so one drag never mixes the two.
                if ((DateTime.Now - dragStartTime).TotalSeconds < timeout
                    || movingMode)
                {
                    // The clamped point must differ from dragStartPoint, which Moving moves
                    // forward as it applies each step.
                    if (start != end)
                    {
                        movingMode = true;
                        Moving(e);
                    }
                }
                else
                {
                    // マウスクリック後、0.3秒以上経過した場合はズーム領域のマウスを移動した状態で描画
                    int x = Math.Min(start.X, end.X);
                    int width = Math.Abs(start.X - end.X);
                    int y = Math.Min(start.Y, end.Y);
                    int height = Math.Abs(start.Y - end.Y);
                    Rectangle rectangle = new Rectangle(x, y, width, height);
                    // Repaints only when the rectangle changes, including the zero-size one from
                    // the replayed move of a still press.
                    if (dragRectangle != rectangle)
                    {
                        dragRectangle = rectangle;
                        Refresh();
                    }
                }
            }
        }
        private void dragControl_MouseUp(object sender, MouseEventArgs e)
        {
            base.OnMouseUp(e);
            // Acts only once the left button is up; the drag state is cleared first, so later
            // moves are ignored.
            if ((Control.MouseButtons & MouseButtons.Left) == 0)
            {
                Rectangle dragRect = dragRectangle;
                Rectangle graphRect = GraphRectangle;
                dragStartPoint = Point.Empty;
                dragRectangle = Rectangle.Empty;
                // A rectangle of 5 px or less in either direction is ignored, so a click or a
                // still hold does not zoom.
                if (5 < dragRect.Width && 5 < dragRect.Height)
                {
                    // ZoomDrag終了
                    int left = dragRect.X;
                    int top = dragRect.Y;
                    int right = dragRect.Right;
                    int bottom = dragRect.Bottom;
                    // Pixel edges become values through GetFreq over the current window, and the
                    // long overload then snaps them inward to whole points.
                    long freq1 = GetFreq(left);
                    long freq2 = GetFreq(right);
                    SetFreqAxis(freq1, freq2);
                    if (!BuiltContextMenu.Zone.Checked)
                    {
                        // Zone表示ではないときはRefとDivの変更
                        int newRef = GetLevel(top);
                        // The top edge becomes the new Ref and the height is spread over ten
                        // divisions, with at least 1 per division: levels -20 at the top and -70
                        // at the bottom give Div 5.
                        int newDiv = Math.Max(1, (newRef - GetLevel(bottom)) / 10);
                        _Ref = newRef;
                        _Div = newDiv;
                    }
                    OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
                }
                // Panning has already moved the window step by step, so Changed is raised only
                // here at its end. A drag reaches rectangle mode only while not panning, so at
                // most one of the two branches applies.
                if (movingMode)
                {
                    // 左クリックしたままで移動終了
                    OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
                    movingMode = false;
                }
                Refresh();
            }
        }
        /// <summary>
        /// Restores the full sweep, the Param's Ref and 10 per division, then reports and repaints;
        /// without Param it does nothing.
        /// </summary>
        private void dragControl_DoubleClick(object sender, EventArgs e)
        {
            base.OnDoubleClick(e);
            if (Param != null)
            {
                _Ref = Param.Ref;
                _Div = 10;
                if (Param.StartHz == Param.StopHz)
                    SetFreqAxis(0L, (long)Param.SWT);
                else
                    SetFreqAxis(Param.StartHz, Param.StopHz);
                OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
                Refresh();
            }
        }

        /// <summary>
        /// Applies one pan step. Vertical motion shifts Ref. Horizontal motion shifts the window by
        /// whole sweep points, clamped to stay inside the sweep. dragStartPoint moves forward only
        /// on the axes that changed.
        /// </summary>
        private void Moving(MouseEventArgs e)
        {
            if (Param == null) return;
            bool refChanged = false;  // Refが変わったかどうかのフラグ
            bool axisChanged = true;  // 表示範囲が変わったかどうかのフラグ
            Point startPoint = dragStartPoint;
            Point currentPoint = e.Location;

            // Refの計算
            int dY = GetLevel(currentPoint.Y) - GetLevel(startPoint.Y);
            // Ref moves opposite to the level change, so the trace follows the cursor; moving the
            // start Y forward makes each call apply only the new increment.
            if (0 < Math.Abs(dY))
            {
                _Ref -= dY;
                dragStartPoint.Y = currentPoint.Y;
                refChanged = true;
            }

            // 現在位置に対するスイープポイントからスイープタイムに換算
            Func<int, long> toValue;
            if (Param.StartHz == Param.StopHz)
                toValue = (index) => Param.SWT * index / (Param.SweepPoints - 1);
            else
                toValue = (index) => Param.StartHz + (Param.StopHz - Param.StartHz) * index / (Param.SweepPoints - 1);

            if (!BuiltContextMenu.Zone.Checked)
            {
                // ドラッグ開始点と現在位置の差を周波数に換算
                long dX = GetFreq(currentPoint.X) - GetFreq(startPoint.X);
                // The drag in sweep points: dX over the width of one point of the full range, a
                // time in zero span. A range of zero moves nothing.
                long range = toValue(Param.SweepPoints - 1) - toValue(0);
                int dI = range == 0 ? 0 : (int)(dX * (Param.SweepPoints - 1) / range);

                // Clamps so the window keeps its width inside 0..SweepPoints-1: with 11 points,
                // window 2..8 and dI -3, the stop end would reach 11, so dI becomes -2 and the
                // window becomes 4..10.
                if (dI < 0)
                {
                    // 右へ移動
                    if (Param.SweepPoints <= stopIndex - dI)
                    {
                        dI = stopIndex - (Param.SweepPoints - 1);
                    }
                }
                else if (0 < dI)
                {
                    // 左へ移動
                    if (startIndex - dI < 0)
                    {
                        dI = startIndex;
                    }
                }
                // A move of less than one sweep point truncates to 0 and leaves the start X
                // unchanged, so small motions add up until they reach a whole point.
                if (dI == 0)
                    axisChanged = false;  // 端点で切り捨てた結果、移動なしと判定されたら再描画不要
                else
                {
                    startIndex -= dI;
                    stopIndex -= dI;
                }
            }
            else
            {
                // Zone表示範囲の移動
                int newIndex = (currentPoint.X * (Param.SweepPoints - 1)) / (GraphRectangle.Width - 1);
                if (0 < (currentPoint.X - startPoint.X))
                {
                    // 右へ移動
                    stopIndex = Math.Min(newIndex + zoneMoveInfo.offsetStopIndex, Param.SweepPoints - 1);
                    startIndex = stopIndex - zoneMoveInfo.offsetStopIndex + zoneMoveInfo.offsetStartIndex;
                }
                else if ((currentPoint.X - startPoint.X) < 0)
                {
                    // 左へ移動
                    startIndex = Math.Max(newIndex + zoneMoveInfo.offsetStartIndex, 0);
                    stopIndex = startIndex + zoneMoveInfo.offsetStopIndex - zoneMoveInfo.offsetStartIndex;
                }
                else
                    axisChanged = false;
            }
            // The values follow the indices, and the start X moves forward only when the window
            // moved.
            if (axisChanged)
            {
                this.startHz = toValue(startIndex);
                this.stopHz = toValue(stopIndex);
                dragStartPoint.X = currentPoint.X;
            }
            if (refChanged || axisChanged)
            {
                Refresh();
            }
        }
        #region OnPaint
        /// <summary>
        /// The drag rectangle is painted after the base, so it lies over the traces.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DrawRectangle(e.Graphics);
        }

        /// <summary>
        /// In zoom mode, maps an x pixel linearly across the current window: a frame at x 40 with
        /// width 201 puts x 140 at the window's midpoint. Zone mode uses the base mapping.
        /// </summary>
        protected override long GetFreq(decimal x)
        {
            if (!BuiltContextMenu.Zone.Checked)
            {
                Rectangle graphRect = GraphRectangle;
                decimal percent = (x - graphRect.X) / (graphRect.Width - 1);
                long freq = (long)(startHz + (stopHz - startHz) * percent);
                return freq;
            }
            else
                return base.GetFreq(x);
        }

        protected override void DrawTrace(Graphics g, Size s)
        {
            if (BuiltContextMenu.Zone.Checked)
            {
                DrawTraceZone(g, s);
            }
            else
            {
                DrawTraceZoom(g, s);
            }
        }

        /// <summary>
        /// Stretches only points startIndex..stopIndex across the width and marks each trace's
        /// highest value in that range.
        /// </summary>
        private void DrawTraceZoom(Graphics g, Size s)
        {
            if (Param == null) return;
            List<PointF> points = new List<PointF>();
            float traceWidth = s.Width - 1;
            float traceHeight = s.Height - 1;
            PointF currentPoint = PointF.Empty;
            PointF markerPoint = PointF.Empty;

            for (int i = 0; i < this.traceParamList.Count; i++)
            {
                double[] values = traceParamList[i].Trace;
                if (values == null || values.Length == 0) continue;
                double markerValue = double.MinValue;
                for (int j = startIndex; j <= stopIndex; j++)
                {
                    double value = values[j];
                    currentPoint.X = ((float)(j - startIndex) / (stopIndex - startIndex)) * traceWidth;
                    // Ref is at the top and Ref - 10*Div at the bottom: Ref -10, Div 10 and value
                    // -60 give half the height.
                    currentPoint.Y = (float)(value - Ref) / (-Div * 10) * traceHeight;
                    // A one-point window divides 0 by 0 and gives NaN, so the point goes to the
                    // left edge; further down, a lone point is extended into a flat line across
                    // the width.
                    if (float.IsNaN(currentPoint.X))
                    {
                        currentPoint.X = 0.0F;
                    }
                    points.Add(currentPoint);
                    if (markerValue < value)
                    {
                        markerValue = value;
                        markerPoint = currentPoint;
                    }
                }
                if (points.Count == 1)
                {
                    points.Add(new PointF(traceWidth, points[0].Y));
                }
                using (Pen pen = new Pen(TraceColor.Get(i)))
                    g.DrawLines(pen, points.ToArray());
                DrawMarker(g, s, markerPoint, markerValue, i);

                // The point list is reused for each trace, and each trace gets its pen colour from
                // its list index.
                points.Clear();
            }
        }

        /// <summary>
        /// Draws every trace point across the full width but looks for the marker only inside the
        /// window.
        /// </summary>
        private void DrawTraceZone(Graphics g, Size s)
        {
            if (Param == null) return;
            List<PointF> points = new List<PointF>();
            float traceWidth = s.Width - 1;
            float traceHeight = s.Height - 1;
            PointF currentPoint = PointF.Empty;
            PointF markerPoint = PointF.Empty;

            for (int i = 0; i < this.traceParamList.Count; i++)
            {
                double[] values = traceParamList[i].Trace;
                if (values == null || values.Length == 0) continue;
                double markerValue = double.MinValue;
                for (int j = 0; j < values.Length; j++)
                {
                    double value = values[j];
                    currentPoint.X = (float)(j) / (values.Length - 1) * traceWidth;
                    currentPoint.Y = (float)(value - Ref) / (-Div * 10) * traceHeight;
                    if (float.IsNaN(currentPoint.X))
                    {
                        currentPoint.X = 0.0F;
                    }
                    points.Add(currentPoint);

                    if (markerValue < value && startIndex <= j && j <= stopIndex)
                    {
                        markerValue = value;
                        markerPoint = currentPoint;
                    }
                }
                // The shading is drawn while handling list entry 0, before that trace's line, so
                // the lines paint over it.
                if (i == 0) DrawZone(g, s);
                using (Pen pen = new Pen(TraceColor.Get(i)))
                    g.DrawLines(pen, points.ToArray());
                DrawMarker(g, s, markerPoint, markerValue, i);
                points.Clear();
            }
        }
        /// <summary>
        /// Greys the parts outside the window with ForeColor at half alpha and labels the window
        /// ends with their values, as times in zero span and as frequencies otherwise.
        /// </summary>
        private void DrawZone(Graphics g, Size s)
        {
            if (Param != null)
            {
                Brush b = new SolidBrush(ForeColor);
                Brush gray = new SolidBrush(Color.FromArgb(128, ForeColor));
                int xWidth = s.Width - 1;
                int xHeight = s.Height - 1;
                Func<float, float> toX = (x) => (float)xWidth * x / (Param.SweepPoints - 1);
                float startX = toX(startIndex);
                float stopX = toX(stopIndex);

                g.FillRectangle(gray, 0, 0, startX, xHeight);
                g.FillRectangle(gray, stopX, 0, xWidth - stopX, xHeight);

                Func<long, string> toText;
                if (Param.StartHz == Param.StopHz)
                    toText = (time) => Util.Time.GetText((int)time);
                else
                    toText = (freq) => Util.Freq.GetText(freq);
                string text = toText(startHz);
                string text2 = toText(stopHz);
                Font bfont = new Font(Font, FontStyle.Bold);
                Func<string, SizeF> measure = (string textTmp) => g.MeasureString(textTmp, bfont);
                SizeF size = measure(text);
                SizeF size2 = measure(text2);

                // The start label goes left of its edge unless it would leave the plot, and the
                // stop label goes right unless it would overflow. If the stop label would begin
                // before the start label ends, it is raised one text line so the two do not
                // overlap.
                float drawX = startX - size.Width < 0 ? startX : startX - size.Width;
                float drawX2 = (stopX + size2.Width) < s.Width ? stopX : stopX - size2.Width;
                float drawY = drawX2 < drawX + size.Width ? xHeight - size2.Height * 2 : xHeight - size2.Height;

                g.DrawString(text, bfont, b, drawX, xHeight - size.Height);
                g.DrawString(text2, bfont, b, drawX2, drawY);
                b.Dispose();
                gray.Dispose();
                bfont.Dispose();
            }
        }
        protected override void DrawFreqAxis(Graphics g, Brush brush, float lh)
        {
            if (BuiltContextMenu.Zone.Checked)
            {
                base.DrawFreqAxis(g, brush, lh);
            }
            else
            {
                // Zoom mode labels the axis with the window's values and its point count, stop -
                // start + 1.
                DrawFreqAxis(g, brush, lh, startHz, stopHz, stopIndex - startIndex + 1, zeroSpan);
            }
        }
        /// <summary>
        /// Draws the outline, a 64-alpha fill and a radius-5 dot at the drag's start point; nothing
        /// is drawn while no rectangle is set.
        /// </summary>
        private void DrawRectangle(Graphics g)
        {
            if (dragRectangle != Rectangle.Empty)
            {
                g.DrawRectangle(Pens.DeepSkyBlue, dragRectangle);
                using (Brush fill = new SolidBrush(Color.FromArgb(64, Color.DeepSkyBlue)))
                    g.FillRectangle(fill, dragRectangle);
                Point p = dragStartPoint;
                int r = 5;
                g.FillEllipse(Brushes.DeepSkyBlue, p.X - r, p.Y - r, r * 2, r * 2);
            }
        }
        #endregion
        #region メニュー関連
        private void menu_Clicked(object sender, ToolStripItemClickedEventArgs e)
        {

            if (e.ClickedItem == BuiltContextMenu.Ref)
            {
                // Ref is shown in the display unit: the unit's offset is added for the dialog,
                // with a range of -65535..65535, and removed again from the result.
                using (FormLevel dlg = new FormLevel(Ref + (int)LevelUnit, LevelUnit, -65535, 65535, "Ref"))
                {
                    if (dlg.ShowDialog(this))
                    {
                        Ref = dlg.Value - (int)LevelUnit;
                    }
                }
            }
            else if (e.ClickedItem == BuiltContextMenu.Div)
            {
                using (FormLevel dlg = new FormLevel(Div, LevelUnit, 1, 65535, "Div"))
                {
                    if (dlg.ShowDialog(this))
                    {
                        Div = dlg.Value;
                    }
                }
            }
            else if (e.ClickedItem == BuiltContextMenu.Start && Param != null)
            {
                // The dialog gets the current start, the sweep start and the current stop; the
                // chosen value is snapped inward to a sweep point while the current stop is kept.
                using (FormFreq dlg = new FormFreq(startHz, Param.StartHz, stopHz, "Start Frequency"))
                {
                    if (dlg.ShowDialog(this))
                    {
                        SetFreqAxis(dlg.Value, stopHz);
                        OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
                        Refresh();
                    }
                }
            }
            else if (e.ClickedItem == BuiltContextMenu.Stop && Param != null)
            {
                // The same as Start, with the current start and the sweep stop around the current
                // stop.
                using (FormFreq dlg = new FormFreq(stopHz, startHz, Param.StopHz, "Stop Frequency"))
                {
                    if (dlg.ShowDialog(this))
                    {
                        SetFreqAxis(startHz, dlg.Value);
                        OnChanged(new SaDisplayEventArgs(startHz, stopHz, startIndex, stopIndex));
                        Refresh();
                    }
                }
            }
            else if (e.ClickedItem == BuiltContextMenu.Zone)
            {
                // Zone mode changes both the drawing and GetFreq, so a repaint is all this needs.
                Refresh();
            }
        }
        #endregion

        #region 内部クラス
        /// <summary>
        /// Distances from the point under the cursor at the press to each window end; an end left
        /// of that point has a negative distance.
        /// </summary>
        struct ZoneMoveInfo
        {
            public int offsetStartIndex;
            public int offsetStopIndex;
        }
        #endregion
    }
}
