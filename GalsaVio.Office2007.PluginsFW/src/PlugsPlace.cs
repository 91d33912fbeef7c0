/*
 * Declares three placement values, Button, Bar and Menu, numbered 0 to 2 by default.
 */
namespace GalsaVio.Office2007.PluginsFW
{
	public enum PlugsPlace { Button, Bar, Menu };
}
