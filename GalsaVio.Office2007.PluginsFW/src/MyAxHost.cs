/*
 * Exposes AxHost's protected image conversion so that a System.Drawing Image can be handed to COM
 * as an IPictureDisp.
 */
using System.Windows.Forms;
using System.Drawing;
using stdole;

namespace GalsaVio.Office2007.PluginsFW
{
	public class MyAxHost : AxHost
	{
		public MyAxHost()
			: base("59EE46BA-677D-4d20-BF10-8D8067CB8B33")
		{
		}
		public static IPictureDisp IPictureDisp(Image Image)
		{
			return (IPictureDisp)GetIPictureDispFromPicture(Image);
		}
	}
}
