/*
 * A resizable window filled by one trace graph. Param and Add pass straight through to the graph,
 * which redraws itself.
 */
using System.Drawing;
using System.Windows.Forms;

namespace SaDisplayLib
{
    /// <summary>
    /// スペクトラム表示ウィンドウ。1つのTraceGraphを持ちます。
    /// </summary>
    public class SaDisplay : Form
    {
        /// <summary>
        /// Internal, so other code in the library can reach the graph directly.
        /// </summary>
        internal readonly TraceGraph traceGraph = new TraceGraph();

        public ICommonSaParam Param
        {
            get { return traceGraph.Param; }
            set { traceGraph.Param = value; }
        }

        public SaDisplay()
        {
            Text = "SaDisplay";
            ClientSize = new Size(800, 500);
            traceGraph.Dock = DockStyle.Fill;
            Controls.Add(traceGraph);
        }

        public void Add(TraceParam traceParam)
        {
            traceGraph.Add(traceParam);
        }
    }
}
