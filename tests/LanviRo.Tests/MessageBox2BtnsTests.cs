using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace LanviRo.Tests
{
    public class MessageBox2BtnsTests
    {
        /// <summary>Shows the prompt and, once it is up, does what the user would.</summary>
        static MessageResult Answer(StartingPosition pos, Action<Form> user)
        {
            Rectangle bounds = Rectangle.Empty;
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form box = Application.OpenForms.OfType<MessageBox2Btns>().FirstOrDefault(f => f.Visible);
                if (box == null) return;
                timer.Stop();
                bounds = box.Bounds;
                user(box);
            };
            timer.Start();
            MessageResult result;
            try { result = MessageBox2Btns.Show(null, "Save the exam?", "Exam", "Save", "Discard", true, pos); }
            finally { timer.Dispose(); }
            if (pos == StartingPosition.AboveMouse)
            {
                // Centred on the mouse with its bottom edge there, kept 5 pixels inside the screen.
                Point m = Control.MousePosition;
                Rectangle area = Screen.FromPoint(m).WorkingArea;
                Assert.True(area.Contains(bounds));
                Assert.True(Math.Abs(bounds.Left + bounds.Width / 2 - m.X) <= 1 || bounds.Left == area.Left + 5 || bounds.Right == area.Right - 5);
                Assert.True(bounds.Bottom == m.Y || bounds.Top == area.Top + 5);
            }
            return result;
        }

        [Fact]
        public void ReturnsTheButtonPressedOrCancelAtEachStartingPosition()
        {
            foreach (StartingPosition pos in new[] { StartingPosition.CenterParent, StartingPosition.AboveMouse })
            {
                Assert.Equal(MessageResult.Btn1, Answer(pos, box => ConfideTests.Click(box, "btnOne")));
                Assert.Equal(MessageResult.Btn2, Answer(pos, box => ConfideTests.Click(box, "btnTwo")));
                Assert.Equal(MessageResult.Cancel, Answer(pos, box => box.Close()));
            }
        }
    }
}
