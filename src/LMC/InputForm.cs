using System;
using System.Drawing;
using System.Windows.Forms;

namespace LMC
{
    public class InputForm : Form
    {
        public int value;

        private Label label1;

        private TextBox textBox1;

        private Button button1;

        private Button button2;

        public InputForm()
        {
            int labelTop = 5;
            base.ClientSize = new Size(177, 95);

            this.label1 = new Label();
            this.label1.AutoSize = true;
            this.label1.Location = new Point(12, labelTop);
            this.label1.Name = "label1";
            this.label1.TabIndex = 0;
            this.label1.Text = "Enter a number between\r\n0 and 999";
            base.Controls.Add(this.label1);

            this.textBox1 = new TextBox();
            // Placed just below the auto-sized two-line label, so changing the label text moves
            // everything beneath it.
            this.textBox1.Top = this.label1.Top + this.label1.Height;
            this.textBox1.Left = 12;
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new Size(156, 20);
            this.textBox1.TabIndex = 1;
            this.textBox1.TextChanged += new EventHandler(this.textBox1_TextChanged);
            this.textBox1.KeyUp += new KeyEventHandler(this.textBox1_KeyUp);
            base.Controls.Add(this.textBox1);

            this.button1 = new Button();
            this.button1.Top = this.textBox1.Top + this.textBox1.Height + 5;
            this.button1.Left = 12;
            this.button1.Name = "button1";
            this.button1.Size = new Size(75, 23);
            this.button1.TabIndex = 2;
            this.button1.Text = "Done";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new EventHandler(this.button1_Click);
            base.Controls.Add(this.button1);

            this.button2 = new Button();
            this.button2.Top = this.button1.Top;
            // Right-aligns Cancel with the text box's right edge: 12 + 156 - 75 = 93.
            this.button2.Left = this.textBox1.Left + this.textBox1.Width - 75;
            this.button2.Name = "button2";
            this.button2.Size = new Size(75, 23);
            this.button2.TabIndex = 3;
            this.button2.Text = "Cancel";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new EventHandler(this.button2_Click);
            base.Controls.Add(this.button2);

            base.FormBorderStyle = FormBorderStyle.FixedDialog;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "InputForm";
            base.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Input";
            base.Load += new EventHandler(this.InputForm_Load);
            // The height is recomputed from the Cancel button's bottom plus a 5-pixel margin,
            // replacing the 95 set earlier.
            base.ClientSize = new Size(177, this.button2.Top + this.button2.Height + 5);
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        private void button1_Click(object sender, EventArgs e)
        {
            int value = 0;
            // A second parse is kept because Enter reaches this check too. Values outside 0..999
            // never get here, as Done stays off for them.
            if (int.TryParse(this.textBox1.Text, out value))
            {
                this.value = value;
                base.Close();
            }
        }

        private void textBox1_TextChanged(object sender, EventArgs e)
        {
            // Runs on every edit, including the empty text at start, so the button is disabled
            // until the text parses to a number in the label's range 0..999.
            int number = -1;
            if (!int.TryParse(this.textBox1.Text, out number) || number < 0 || number > 999)
            {
                this.button1.Enabled = false;
            }
            else
            {
                this.button1.Enabled = true;
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            this.value = 0;
            base.Close();
        }

        private void InputForm_Load(object sender, EventArgs e)
        {
            // Load resets value each time the form is shown, so a reused instance closed by the
            // title bar reports zero, as Cancel does.
            this.value = 0;
            this.textBox1_TextChanged(sender, e);
        }

        private void textBox1_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                int value = 0;
                // Done is on only for a number in 0..999 (see textBox1_TextChanged), and Enter
                // takes the same values.
                if (this.button1.Enabled && int.TryParse(this.textBox1.Text, out value))
                {
                    this.value = value;
                    base.Close();
                }
                // Set for every Return press, even when the text doesn't parse to a number in
                // range, in which case the form stays open with value unchanged.
                e.Handled = true;
            }
        }
    }
}
