namespace GalsaVio.Office2007.PluginsFW
{
	/// <summary>
	/// Gives the text of a key from the dispatcher's .mui file.
	/// </summary>
	public delegate string Intl(string key);

	/// <summary>
	/// What the loader and the dispatcher use of a plugin.
	/// </summary>
	public interface IOfficePlugin
	{
		string Name { get; }
		string LoadedFromDirectory { get; set; }
		object Config { get; set; }
	}
}
