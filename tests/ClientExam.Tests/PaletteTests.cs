using System.Collections.Generic;
using examdata.client.examProperties.answers;
using examlib.UserControls.ColorPicUI;
using Xunit;

namespace ClientExam.Tests
{
    public class PaletteTests
    {
        [Fact]
        public void Display_WithoutPen_SelectsTheFirstEnabledMode()
        {
            PaletteConfig config = new PaletteConfig();
            config.EnabledDrawModes = new List<PaletteConfig.DrawType> { PaletteConfig.DrawType.Fill, PaletteConfig.DrawType.Eraser };
            using (Palette palette = new Palette(config))
            {
                PaletteConfig.DrawType? mode = null;
                palette.DrawModeChange += (s, e) => mode = e.Mode;
                palette.Display();
                Assert.Equal(PaletteConfig.DrawType.Fill, mode);
            }
        }
    }
}
