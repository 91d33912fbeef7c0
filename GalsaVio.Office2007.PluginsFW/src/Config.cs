/*
 * Persists a configuration object as XML, using an XmlSerializer built for the runtime type so
 * that a subclass's own properties are written and read. SaveTo writes the current instance.
 * RestoreFrom builds and returns a new instance from a file rather than filling this one, so
 * callers must use the returned object.
 */
using System;
using GalsaVio.Globalization;
using System.Drawing.Design;
using System.Xml.Serialization;
using System.Xml;
using System.Windows.Forms;

namespace GalsaVio.Office2007.PluginsFW
{
	[Serializable,System.Xml.Serialization.XmlRoot("cfg")]

	public abstract class Config: GlobalizedObject
	{
		public object RestoreFrom(string FileName)
		{
			// GetType yields the derived class, so the serializer covers the subclass's properties
			// and not only Config's.
			Type this_type = this.GetType();
			XmlSerializer serializer = new XmlSerializer(this_type);

			serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
			serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);

			XmlTextReader reader = null;
			try
			{
				reader = new XmlTextReader(FileName);
				// A null resolver stops the reader from fetching external DTDs or entities that
				// the file refers to.
				reader.XmlResolver = null;
				// Any failure, such as a missing file or malformed XML, ends in the catch below
				// and yields null instead of an exception.
				return serializer.Deserialize(reader);
					   
			}
			catch { return null;}
			finally{if (reader != null) reader.Close();}
		}

		public bool SaveTo(string FileName)
		{
			Type this_type = this.GetType();
			XmlTextWriter writer=null;
			try
			{
				XmlSerializer serializer = new XmlSerializer(this_type);
				// Unicode here means UTF-16, and an existing file is overwritten.
				writer = new XmlTextWriter(FileName, System.Text.Encoding.Unicode);
				writer.Formatting = Formatting.Indented;
				serializer.Serialize(writer, this);
				return true;
			}
			catch (Exception e)
			{
				// The error is shown to the user and reported as false rather than rethrown.
				MessageBox.Show(e.Message, "Error while save config");
				return false;

			}
			finally
			{
				if (writer != null)	writer.Close();
			}
		}

		void serializer_UnknownNode(object sender, XmlNodeEventArgs e)
		{
		}

		void serializer_UnknownAttribute(object sender, XmlAttributeEventArgs e)
		{
		}
	}
}
