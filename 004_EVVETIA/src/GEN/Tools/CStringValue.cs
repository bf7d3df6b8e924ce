/*
 * Attaches a display string to enum members through StringValueAttribute and reads it back by
 * reflection. ToStringValue looks up the member named by the value's ToString and returns the text
 * of its first such attribute. It returns an empty string when the attribute is absent or no
 * member matches, as with an undefined number. FromStringValue scans every value of the given type
 * for an exact, case-sensitive text match.
 */
using System;
using System.Reflection;

namespace EVVETIA.GEN.Tools
{
	/// <summary>
	/// Summary description for CStringValue.
	/// </summary>
	public class StringValueAttribute : Attribute 
	{
		public string StringValue { get; protected set; }
		
		public StringValueAttribute(string value)
		{
            StringValue = value;
		}
	}//end StringValueAttribute

	public static class CustomAttributeHelper
	{
		public static string ToStringValue(this Enum en)   
		{
			string result = string.Empty;

			Type type = en.GetType();
   
			MemberInfo[] memInfo = type.GetMember(en.ToString());
   
			if (memInfo != null && memInfo.Length > 0)        
			{   
				object[] attributes = memInfo[0].GetCustomAttributes(typeof(StringValueAttribute), false);            
   
				if (attributes != null && attributes.Length > 0)            
				{   
					result = ((StringValueAttribute)attributes[0]).StringValue;            
				}            
			}            

			return result;
		}

		public static Enum FromStringValue(this Enum en, Type type, string text)
		{
			Enum result = null;

			foreach (var value in Enum.GetValues(type))
			{
				MemberInfo[] membersInfo = type.GetMember(value.ToString());
   
				if (membersInfo != null && membersInfo.Length > 0)        
				{   
					object[] attributes = membersInfo[0].GetCustomAttributes(typeof(StringValueAttribute), false);            
   
					if (attributes != null && attributes.Length > 0)            
					{
						string temp = ((StringValueAttribute)attributes[0]).StringValue;
						// Every value is checked without stopping, so if two members share a text
						// the last one in GetValues order is returned; null comes back when
						// nothing matches.
						if (temp.Equals(text))
						{
							result = (Enum)value;
						}
					}            
				}
			}

			return result;
		}
	}
}
