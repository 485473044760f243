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
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form box = Application.OpenForms.OfType<MessageBox2Btns>().FirstOrDefault(f => f.Visible);
                if (box == null) return;
                timer.Stop();
                if (pos == StartingPosition.AboveMouse)
                {
                    // Centred on the mouse, its bottom edge at the mouse, inside the screen.
                    Point m = Control.MousePosition;
                    Rectangle area = Screen.FromPoint(m).WorkingArea;
                    Assert.True(area.Contains(box.Bounds));
                    Assert.True(Math.Abs(box.Left + box.Width / 2 - m.X) <= 1 || box.Left == area.Left + 5 || box.Right == area.Right - 5);
                    Assert.True(box.Bottom == m.Y || box.Top == area.Top + 5);
                }
                user(box);
            };
            timer.Start();
            try { return MessageBox2Btns.Show(null, "Save the exam?", "Exam", "Save", "Discard", true, pos); }
            finally { timer.Dispose(); }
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
