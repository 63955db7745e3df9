/*
 * Defines a flat black button with white text that draws its own label, so disabled text can use a
 * settable grey instead of the system look. OnPaint sets a flag that makes the Text getter return
 * empty while the base class paints the background and border. It then clears the flag and draws
 * the real text centred and word-wrapped with TextRenderer.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace RalveZo
{
    // Created 04/02/2019 Fixes in Version 1.20
    // Changed Background style of buttons

    public class BlackButton : Button
    {
        /// <summary>
        /// True only during the base paint call, so that call sees an empty Text and draws no
        /// label.
        /// </summary>
        private bool m_BasePaint = false;

        public BlackButton()
        {
            ForeColor = Color.White;
            BackColor = Color.Black;
            TabStop = false;
            FlatStyle = FlatStyle.Flat;
            FlatAppearance.BorderSize = 1;
            // Default grey used for the label while the button is disabled.
            DisabledForeColor = Color.FromArgb(109, 109, 109);

            MouseEnter += (s, e) => Cursor = Cursors.Hand;
            MouseLeave += (s, e) => Cursor = Cursors.Arrow;
        }


        public Color DisabledForeColor { get; set; }

        public override string Text
        {
          get
          {
            if (m_BasePaint)
              return "";
            else
              return base.Text;
          }
          set
          {
            base.Text = value;
          }
        }
        protected override void OnPaint(PaintEventArgs pevent)
        {
          m_BasePaint = true;
          base.OnPaint(pevent);
          // The flag is cleared before DrawText reads this.Text; otherwise the label would come
          // out empty.
          m_BasePaint = false;

          TextFormatFlags textFormattingFlags = 
            TextFormatFlags.HorizontalCenter | 
              TextFormatFlags.VerticalCenter | 
                TextFormatFlags.WordBreak;

          // The colour is picked by Enabled: ForeColor when enabled, DisabledForeColor when not.
          TextRenderer.DrawText(pevent.Graphics, this.Text, this.Font, new Rectangle(this.ClientRectangle.Location, this.ClientRectangle.Size), this.Enabled ? this.ForeColor : this.DisabledForeColor, textFormattingFlags);
        }
    }
}
