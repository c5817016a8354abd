/*
 * Static string helpers for splitting, casing, joining dictionary values or enum names into
 * pipe-separated lists, short-list membership tests, extraction between markers, UTF-8 bit
 * rendering and digit checks. The methods keep no state between calls.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections.Generic; // for Dictionary

namespace daltaRa.Common 
{ 
	public class MyString
	{
		//------------------------------------------------------------
		public static string[] SplitString(string t)
		{
			// Splits on space, hyphen and tab; adjacent separators yield empty entries, so "a  b"
			// gives three items.
			return t.Split(new Char[] { ' ', '-', '\t' });
		}

		public static string GetSplit(int index, string t, string delimiter)
		{
			// Convert.ToChar needs a one-character string, so only single-character delimiters can
			// be used here.
			char chr = Convert.ToChar(delimiter);
			string[] list = t.Split(chr);

			if (index < list.Length) 
			{
				return list[index];
			}
			// An index past the last piece returns null instead of throwing.
			return null;
		}

		//------------------------------------------------------------
		public static string NormalCase(string text)
		{
			StringBuilder newText= new StringBuilder();

			// Upper-cases only the first character and lower-cases the rest, so "hELLO wORLD"
			// becomes "Hello world"; an empty string returns empty.
			for (int i=0; i<text.Length; i++)
			{
				if (i==0)
				{
					newText.Append(text.Substring(i,1).ToUpper());
				}
				else
				{
					newText.Append(text.Substring(i,1).ToLower());
				}

			}
			return newText.ToString();

		}

		//------------------------------------------------------------
		public static string ConvertDicToStringList(Dictionary<int, string> data)
		{
			string tmpString = "";

			// Reads keys 0 to Count-1 in order, so the dictionary must hold exactly those keys;
			// {0:"a",1:"b"} becomes "a|b".
			for (int i = 0; i < data.Count(); i++)
			{
				if(i==0)
				{
					tmpString += data[i];
				}
				else
				{
					tmpString += "|" + data[i];
				}
			}

			return tmpString;
		}

		//------------------------------------------------------------
		public static IDictionary<string, int> ConvertEnumToDictionary<K>()
		{
			if (typeof(K).BaseType != typeof(Enum)) throw new InvalidCastException();

			// Maps each member name to its integer value, so an enum with Red=1 and Blue=2 gives
			// {"Red":1,"Blue":2}.
			return Enum.GetValues(typeof(K)).Cast<int>().ToDictionary(currentItem => Enum.GetName(typeof(K), currentItem));
		}

		//------------------------------------------------------------
		public static string ConvertEnumToStringList(Enum enumData)
		{
			Array arr = Enum.GetValues(enumData.GetType());
			string tmpString = "";
			int counterListItems = -1;
			string tmpSplitString = "";

			foreach (object obj in arr)
			{
				tmpSplitString = ((Enum)obj).ToString();
				// Underscores become spaces before joining with "|", so Manifold_Val_Open is
				// listed as "Manifold Val Open".
				tmpSplitString = tmpSplitString.Replace('_', ' ');
				counterListItems++;

				if (counterListItems == 0)
				{
					tmpString += tmpSplitString;
				}
				else
				{
					tmpString += "|" + tmpSplitString;
				}
			}

			return tmpString;
		}

		//------------------------------------------------------------
		public static bool IsInRange(short target, List<short> range)
		{
			// A null or empty range means no restriction, so every target counts as in range.
			if(range == null || range.Count() == 0)
			{
				return true;
			}
			
			for(int i = 0; i < range.Count(); i++)
			{
				if(range[i] == target)
				{
					return true;
				}
			}

			return false;
		}

		//------------------------------------------------------------
		public static string ExtractBetween(string text, string start, string end, bool andRemove = false)
		{
			// Both markers must be present, otherwise an empty string is returned.
			if (!text.Contains(start) | !text.Contains(end))
			{
				return string.Empty;
			}

			string extractedText = string.Empty;
			int indexStart = text.IndexOf(start);	
			indexStart = indexStart == -1 ? 0 : indexStart + start.Length;

			int indexEnd = text.LastIndexOf(end);
			if (indexEnd == -1) {
				indexEnd = text.Length;

			}

			// The slice runs from just after the first start marker to the last end marker, so
			// "a[b]c]" with "[" and "]" yields "b]c".
			var length = indexEnd - indexStart;
			extractedText = text.Substring(indexStart, length);
			if (andRemove)
			{
				text.Replace(string.Format("{0}{1}{2}", start, extractedText, end), "");
			}
			return extractedText;
		}

		//------------------------------------------------------------
		public static string ToBinaryString(string text)
		{		
			// Each UTF-8 byte becomes eight zero-padded bits, so "A" gives "01000001" and a
			// non-ASCII character gives several bytes.
			return String.Join("", Encoding.UTF8.GetBytes(text).Select(n => Convert.ToString(n, 2).PadLeft(8, '0')));
		}
		//------------------------------------------------------------
		public static bool IsNumeric(string value)
		{
			// char.IsNumber also accepts non-ASCII numeric characters, and an empty string returns
			// true because All over no characters is true.
			return value.All(char.IsNumber);
		}

		//-------------------------------------------------------------------
	}

//---------------------------
}
