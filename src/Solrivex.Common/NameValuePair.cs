/*
 * Serializable record of a name, a value and a description. Both filling constructors route
 * through one private helper: the two-argument one sets the description to an empty string, and
 * the parameterless one leaves all three fields null.
 */
using System;

namespace Solrivex.Common
{
	[Serializable()]
	public class NameValuePair
	{
		#region "Private Members"

		private String _name;
		private String _value;
		private String _description;

		#endregion

		#region "Public Constructors"

		public NameValuePair()
		{

		}

		public NameValuePair(String name, String value)
		{
			this.FillNameValuePair(name, value, "");
		}

		public NameValuePair(String name, String value, String description)
		{
			this.FillNameValuePair(name, value, description);
		}

		#endregion

		#region "Public Members"

		public String Name
		{
			get { return this._name; }
			set { this._name = value; }
		}

		public String Value
		{
			get { return this._value; }
			set { this._value = value; }
		}

		public String Description
		{
			get { return this._description; }
			set { this._description = value; }
		}

		/// <summary>
		/// Assigns without checks, so null arguments are stored as given.
		/// </summary>
		private void FillNameValuePair(String name, String value, String description)
		{
			this._name = name;
			this._value = value;
			this._description = description;
		}

		#endregion
	}
}
