using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Resources;

namespace ClientExam.QuestionEditors.ColorPicUI
{
	[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
	[DebuggerNonUserCode]
	internal class PalletteResource
	{
		private static ResourceManager resourceMan;

		private static CultureInfo resourceCulture;

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static ResourceManager ResourceManager
		{
			get
			{
				if (object.ReferenceEquals(resourceMan, null))
				{
					ResourceManager resourceManager = new ResourceManager("ClientExam.QuestionEditors.ColorPicUI.PalletteResource", typeof(PalletteResource).Assembly);
					resourceMan = resourceManager;
				}
				return resourceMan;
			}
		}

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static CultureInfo Culture
		{
			get
			{
				return resourceCulture;
			}
			set
			{
				resourceCulture = value;
			}
		}

		internal static Bitmap eraser
		{
			get
			{
				object @object = ResourceManager.GetObject("eraser", resourceCulture);
				return (Bitmap)@object;
			}
		}

		internal static Bitmap fill
		{
			get
			{
				object @object = ResourceManager.GetObject("fill", resourceCulture);
				return (Bitmap)@object;
			}
		}

		internal static Bitmap Pen
		{
			get
			{
				object @object = ResourceManager.GetObject("Pen", resourceCulture);
				return (Bitmap)@object;
			}
		}

		internal static Bitmap Text
		{
			get
			{
				object @object = ResourceManager.GetObject("Text", resourceCulture);
				return (Bitmap)@object;
			}
		}

		internal PalletteResource()
		{
		}
	}
}
