/*
 * Base for settings persisted as XML, with the serializer built for the runtime type so a
 * subclass's public members are what is written and read. RestoreFrom does not fill this object:
 * it returns a new instance, or null on any failure, for the caller to cast and adopt. SaveTo
 * reports failure with a message box and false.
 */
using System ;
using System.Xml ;
using System.Xml.Serialization ;
using System.Text ;
using System.Windows.Forms ;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Summary description for Config.
	/// </summary>
	[Serializable]
	public abstract class Config
	{
		public object RestoreFrom(string FileName) 
		{
			Type configType = this.GetType();
			XmlSerializer serializer = new XmlSerializer(configType);
			serializer.UnknownNode += 
				new XmlNodeEventHandler( serializer_UnknownNode );
			serializer.UnknownAttribute += 
				new XmlAttributeEventHandler( serializer_UnknownAttribute );
			
			XmlTextReader xmlReader = null;
			try 
			{
				xmlReader = new XmlTextReader(FileName);
				// With no resolver, DTDs or entities that point at other resources are not fetched
				// while reading.
				xmlReader.XmlResolver = null;
				return serializer.Deserialize(xmlReader);
			}
			catch 
			{
				return null;
			}
			finally
			{
				if ( xmlReader != null )
					xmlReader.Close();
			}
		}
		public bool SaveTo(string FileName) 
		{
			XmlSerializer serializer;
			Type configType = this.GetType();

			XmlTextWriter xmlWriter = null;
			try 
			{
				serializer = new XmlSerializer(configType);

				// Writes indented UTF-16 text and replaces any existing file.
				xmlWriter = new XmlTextWriter(FileName, Encoding.Unicode);
				xmlWriter.Formatting = Formatting.Indented;
				serializer.Serialize(xmlWriter, this);
				return true;
			}
			catch (Exception e) 
			{
				MessageBox.Show(e.Message, "Error while save config");
				return false;
			}
			finally 
			{
				if ( xmlWriter != null )
					xmlWriter.Close();
			}
		}

		/// <summary>
		/// Errors and warnings from serialization of 
		/// unknown elements and attributes goes here
		/// </summary>
		private void serializer_UnknownNode 
			(object sender, XmlNodeEventArgs e)
		{
		}

		/// <summary>
		/// Left empty, like the node handler, so unknown elements and attributes are skipped and
		/// deserialization goes on.
		/// </summary>
		private void serializer_UnknownAttribute
			(object sender, XmlAttributeEventArgs e)
		{
		}

	}
}
