/*
 * Keeps name/value pairs matched by name without regard to case. Adding a pair, or setting one
 * through the string indexer, copies its value and description into any stored entry with the same
 * name; otherwise the pair is appended. The getter returns the first match or null.
 */
using System;
using System.Collections.Generic;

namespace Solrivex.Common
{
	public class NameValuePairList : List<NameValuePair>
	{
		public NameValuePairList()
			: base()
		{

		}

		#region new Methods
		/// <summary>
		/// Hides List.Add, so calls through a List&lt;NameValuePair&gt; reference skip this name
		/// check.
		/// </summary>
		public new void Add(NameValuePair value)
		{
			bool wasSet = false;

			foreach (NameValuePair nvp in this)
			{
				if (String.Compare(nvp.Name, value.Name, true) == 0)
				{
					nvp.Value = value.Value;
					nvp.Description = value.Description;
					wasSet = true;
				}
			}

			if (!wasSet)
				base.Add(value);
		}

		#endregion

		#region new indexer

		#region Get/Set by string
		/// <summary>
		/// Gets or sets the NameValuePair with the given name
		/// </summary>
		public NameValuePair this[String name]
		{
			get
			{
				foreach (NameValuePair nvp in this)
				{
					if (String.Compare(nvp.Name, name, true) == 0)
						return nvp;
				}

				return null;
			}
			set
			{
				bool wasSet = false;

				foreach (NameValuePair nvp in this)
				{
					if (String.Compare(nvp.Name, value.Name, true) == 0)
					{
						nvp.Value = value.Value;
						nvp.Description = value.Description;
						wasSet = true;
					}
				}

				if (!wasSet)
					this.Add(value);
			}
		}
		#endregion

		#endregion
	}
}
