/*
 * Loads one language's strings from an XML .mui file and uses them to rename properties in
 * property grids. Globalizer.GetInstance fills a dictionary for one LCID, and its indexer gives
 * the key back when no text exists. GlobalizedObject answers the grid's property queries itself.
 * It builds a Globalizer from LocalsFileName on each GetProperties call and wraps every default
 * descriptor in GlobalizedPropertyDescriptor. That wrapper fixes its display name and description
 * when it is built and passes every other call to the wrapped descriptor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Xml;
using System.Xml.Serialization;

namespace GalsaVio.Globalization
{
	/// <summary>
	/// Strings of one language from a .mui file: XML with one &lt;strings lcid="..."&gt; section per
	/// language, each holding &lt;s key="..."&gt;text&lt;/s&gt;. A missing file or key gives the key back,
	/// a missing LCID the file's first section.
	/// </summary>
	public class Globalizer
	{
		/// <summary>
		/// Filled by indexer assignment, so a duplicate key keeps the last text read.
		/// </summary>
		private Dictionary<string, string> strings = new Dictionary<string, string>();

		/// <summary>
		/// Private, so instances come only from GetInstance.
		/// </summary>
		private Globalizer()
		{
		}

		public static Globalizer GetInstance(int lcid, string fileName)
		{
			Globalizer result = new Globalizer();
			// Any failure ends loading silently: a missing file, a null name, no strings section,
			// or an s element without a key. Entries read before the failure stay.
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.Load(fileName);
				// For example, LCID 1049 gives the XPath strings[@lcid='1049']. If no section
				// matches, the next line takes the first strings child.
				XmlNode section = doc.DocumentElement.SelectSingleNode(string.Format("strings[@lcid='{0}']", lcid));
				if (section == null) section = doc.DocumentElement.SelectSingleNode("strings");
				foreach (XmlNode s in section.SelectNodes("s"))
					result.strings[s.Attributes["key"].Value] = s.InnerText;
			}
			catch
			{
			}
			return result;
		}

		public string this[string key]
		{
			get
			{
				string text;
				// Callers detect a missing text by comparing the result with the key.
				return strings.TryGetValue(key, out text) ? text : key;
			}
		}
	}

	/// <summary>
	/// Shows its public properties in property grids under names and descriptions from the .mui
	/// file LocalsFileName: keys "&lt;type full name&gt;.&lt;Property&gt;" and "...&lt;Property&gt;Description".
	/// </summary>
	[Serializable]
	public abstract class GlobalizedObject : ICustomTypeDescriptor
	{
		private string localsFileName;

		/// <summary>
		/// XmlIgnore keeps the path out of serialized settings, and Browsable(false) hides it from
		/// grids that filter on that attribute.
		/// </summary>
		[XmlIgnore, Browsable(false)]
		public string LocalsFileName
		{
			get { return localsFileName; }
			set { localsFileName = value; }
		}

		public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
		{
			// Created on every call, so the .mui file is reread each time the grid asks.
			Globalizer strings = Globalizer.GetInstance(CultureInfo.CurrentCulture.LCID, localsFileName);
			List<PropertyDescriptor> result = new List<PropertyDescriptor>();
			// Passing true for noCustomTypeDesc reads the reflected properties and does not call
			// back into this method.
			foreach (PropertyDescriptor p in TypeDescriptor.GetProperties(this, attributes, true))
				result.Add(new GlobalizedPropertyDescriptor(p, strings));
			return new PropertyDescriptorCollection(result.ToArray());
		}

		public PropertyDescriptorCollection GetProperties()
		{
			return GetProperties(null);
		}

		public AttributeCollection GetAttributes() { return TypeDescriptor.GetAttributes(this, true); }
		public string GetClassName() { return TypeDescriptor.GetClassName(this, true); }
		public string GetComponentName() { return TypeDescriptor.GetComponentName(this, true); }
		public TypeConverter GetConverter() { return TypeDescriptor.GetConverter(this, true); }
		public EventDescriptor GetDefaultEvent() { return TypeDescriptor.GetDefaultEvent(this, true); }
		public PropertyDescriptor GetDefaultProperty() { return TypeDescriptor.GetDefaultProperty(this, true); }
		public object GetEditor(Type editorBaseType) { return TypeDescriptor.GetEditor(this, editorBaseType, true); }
		public EventDescriptorCollection GetEvents(Attribute[] attributes) { return TypeDescriptor.GetEvents(this, attributes, true); }
		public EventDescriptorCollection GetEvents() { return TypeDescriptor.GetEvents(this, true); }
		/// <summary>
		/// Returning this makes the wrapped descriptors read and write this object.
		/// </summary>
		public object GetPropertyOwner(PropertyDescriptor pd) { return this; }

		private class GlobalizedPropertyDescriptor : PropertyDescriptor
		{
			private PropertyDescriptor property;
			private string displayName;
			private string description;

			public GlobalizedPropertyDescriptor(PropertyDescriptor property, Globalizer strings)
				: base(property)
			{
				this.property = property;
				// For example, Caption on type A.Cfg gives the keys "A.Cfg.Caption" and
				// "A.Cfg.CaptionDescription".
				string key = property.ComponentType.FullName + "." + property.Name;
				// A text equal to its key counts as missing, so the property keeps its own display
				// name.
				displayName = strings[key] == key ? property.DisplayName : strings[key];
				key += "Description";
				description = strings[key] == key ? property.Description : strings[key];
			}

			public override string DisplayName { get { return displayName; } }
			public override string Description { get { return description; } }
			public override Type ComponentType { get { return property.ComponentType; } }
			public override bool IsReadOnly { get { return property.IsReadOnly; } }
			public override Type PropertyType { get { return property.PropertyType; } }
			public override bool CanResetValue(object component) { return property.CanResetValue(component); }
			public override object GetValue(object component) { return property.GetValue(component); }
			public override void ResetValue(object component) { property.ResetValue(component); }
			public override void SetValue(object component, object value) { property.SetValue(component, value); }
			public override bool ShouldSerializeValue(object component) { return property.ShouldSerializeValue(component); }
		}
	}
}
