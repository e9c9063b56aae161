/*
 * Wraps a deserialized swiftpnp2 parameter list and answers lookups by name, converting values to
 * booleans and integers for the content writer.
 */
using System;
using System.IO;
using System.Xml.Serialization;


namespace Sage.Eb.SwiftPNP2
{
	public class SwiftPNP2Params
	{
		swiftpnp2 parameters;

		public SwiftPNP2Params(string _xmlValues)
		{
			XmlSerializer mySerializer = new XmlSerializer(typeof(swiftpnp2));
			using (TextReader myReader = new StringReader(_xmlValues))
			{
			parameters=(swiftpnp2)mySerializer.Deserialize(myReader);

			}
		}

		#region Méthodes generiques
		public bool IsValueSpecified(string name)
		{
			return !String.IsNullOrEmpty(this.GetValue(name));
		}

		public bool GetValueBoolean(string name)
		{
			string v = GetValue(name);
			if(v == null)
				return(false);
			// Only "true", ignoring case and surrounding spaces, gives true.
			return((v.ToLower().Trim() == "true") ? true : false);
		}

		public int GetValueInteger(string name)
		{
			int v = 0;
			string s = GetValue(name);
			if (!String.IsNullOrEmpty(s))
				int.TryParse(s, out v);
			return(v);
		}

		/// <summary>
		/// Takes the first entry whose name matches exactly, case included; an empty value falls
		/// back to that entry's default, and an unknown name gives null.
		/// </summary>
		public string GetValue(string name)
		{
			string resultat=null;

			foreach(swiftpnp2Parameter parameter in parameters.parameter)
			{
				if(parameter.name==name)
				{
					if(String.IsNullOrEmpty(parameter.Value))
					{
						resultat=parameter.@default;
						break;
					}
					resultat=parameter.Value;
					break;
				}
			}
			return(resultat);
		}
		public void SetValue(string name, string value)
		{
			// Changes only an existing entry and ignores unknown names; setting an empty value
			// makes GetValue return the entry's default.
			foreach(swiftpnp2Parameter parameter in parameters.parameter)
			{
				if(parameter.name==name)
				{
					parameter.Value=value;
					break;
				}
			}
			return;
		}

		#endregion Méthodes generiques
	}
}
