/*
 * Modal dialogs that ask for one number. FormValue lays out a NumericUpDown, a unit label and OK
 * and Cancel buttons. FormLevel and FormFreq pass their range and unit to it and read the entered
 * number back as int or long. The caller shows the dialog with ShowDialog, which turns the result
 * into true for OK, and then reads Value.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace SaDisplayLib
{
    /// <summary>
    /// 数値を1つ入力するダイアログ。値は最小値と最大値の範囲に収められる。
    /// </summary>
    public class FormValue : Form
    {
        protected readonly NumericUpDown numeric = new NumericUpDown();
        protected readonly Label unitLabel = new Label();

        /// <summary>
        /// Protected, so only the subclasses build the dialog, each fixing its own unit text and
        /// value type.
        /// </summary>
        protected FormValue(decimal value, decimal minimum, decimal maximum, string unit, string caption)
        {
            Text = caption;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(260, 70);
            numeric.SetBounds(10, 10, 190, 20);
            numeric.Minimum = minimum;
            numeric.Maximum = maximum;
            numeric.ThousandsSeparator = true;
            // The value is clamped into the range before it is assigned, because NumericUpDown
            // throws ArgumentOutOfRangeException for a value outside Minimum..Maximum. For
            // example, 150 with a range of 0..100 opens showing 100.
            numeric.Value = Math.Min(Math.Max(value, minimum), maximum);
            unitLabel.SetBounds(205, 12, 50, 20);
            unitLabel.Text = unit;
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            ok.SetBounds(94, 38, 75, 23);
            cancel.SetBounds(175, 38, 75, 23);
            Controls.AddRange(new Control[] { numeric, unitLabel, ok, cancel });
            // With these two set, Enter presses OK and Esc presses Cancel, and each button's
            // DialogResult closes the modal form.
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>
        /// OKで閉じたときtrue。
        /// </summary>
        public new bool ShowDialog(IWin32Window owner)
        {
            // This hides Form.ShowDialog(owner) instead of overriding it, so a call made through a
            // plain Form reference still returns the DialogResult.
            return base.ShowDialog(owner) == DialogResult.OK;
        }
    }

    /// <summary>
    /// レベルの入力ダイアログ。
    /// </summary>
    public class FormLevel : FormValue
    {
        /// <summary>
        /// The enum member's name becomes the unit label, for example "dBm".
        /// </summary>
        public FormLevel(int value, LevelUnitType unit, int minimum, int maximum, string caption)
            : base(value, minimum, maximum, unit.ToString(), caption)
        {
        }

        public int Value { get { return (int)numeric.Value; } }
    }

    /// <summary>
    /// 周波数 [Hz] の入力ダイアログ。
    /// </summary>
    public class FormFreq : FormValue
    {
        /// <summary>
        /// long converts to decimal without loss, so the whole Hz range reaches the NumericUpDown
        /// exactly.
        /// </summary>
        public FormFreq(long value, long minimum, long maximum, string caption)
            : base(value, minimum, maximum, "Hz", caption)
        {
        }

        public long Value { get { return (long)numeric.Value; } }
    }
}
