/*
 * Event signature and payload for a changed display window. TraceGraph raises it after zooms,
 * pans, gestures and menu edits. The args carry the new start and stop values with their matching
 * sweep-point indices, set once at construction.
 */
using System;

namespace SaDisplayLib
{
    public delegate void SaDisplayEventHandler(object sender, SaDisplayEventArgs e);
    public class SaDisplayEventArgs : EventArgs
    {
        // 変更後の開始周波数
        public readonly long StartHz;
        // 変更後の終了周波数
        public readonly long StopHz;
        // 変更後のスイープポイントでの開始周波数
        public readonly int StartSweepPoint;
        // 変更後のスイープポイントでの終了周波数
        public readonly int StopSweepPoint;

        public SaDisplayEventArgs(long startHz, long stopHz, int startSweepPoint, int stopSweepPoint)
        {
            this.StartHz = startHz;
            this.StopHz = stopHz;
            this.StartSweepPoint = startSweepPoint;
            this.StopSweepPoint = stopSweepPoint;
        }
    }
}
