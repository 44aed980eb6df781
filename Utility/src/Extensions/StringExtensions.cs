/*
 * String helpers for wrapping text in quotes or brackets, case-insensitive ordinal comparison,
 * removing substrings and whitespace, splitting, and numbering duplicate names. Each returns a new
 * string or a lazy sequence and leaves the input unchanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Utility.Extensions
{
	public static class StringExtensions
	{

		public static string InSingleQuotes(this string x)
		{
			return "'" + x + "'";
		}

		public static string InDoubleQuotes(this string x)
		{
			return "\"" + x + "\"";
		}

		public static string InParentheses(this string x)
		{
			return "(" + x + ")";
		}

		public static string InSquareBrackets(this string x)
		{
			return "[" + x + "]";
		}

		public static string InCurlyBraces(this string x)
		{
			return "{" + x + "}";
		}

		public static string InSpaces(this string x)
		{
			return " " + x + " ";
		}

		public static bool RoughlyEquals(this string x, string other)
		{
			// Ordinal ignore-case comparison applies no culture rules, so results do not vary with
			// the current culture.
			return string.Equals(x, other, StringComparison.OrdinalIgnoreCase);
		}

		public static bool RoughlyStartsWith(this string x, string other)
		{
			return x.StartsWith(other, StringComparison.OrdinalIgnoreCase);
		}

		public static bool RoughlyEndsWith(this string x, string other)
		{
			return x.EndsWith(other, StringComparison.OrdinalIgnoreCase);
		}

		public static string RemoveFirstInstance(this string input, string instanceToRemove)
		{
			int idx = input.IndexOf(instanceToRemove, StringComparison.Ordinal);
			if (idx >= 0)
			{
				return input.Remove(idx, instanceToRemove.Length);
			}
			else
			{
				return input;
			}
		}

		public static string RemoveLastInstance(this string input, string instanceToRemove)
		{
			// Only a trailing match is removed: "abab" minus "ab" gives "ab".
			if (input.EndsWith(instanceToRemove))
			{
				input = input.Substring(0, input.LastIndexOf(instanceToRemove));
			}

			return input;
		}

		/// <summary>
		/// StringReader splits on "\r\n", "\n" or "\r"; a null input yields no lines.
		/// </summary>
		public static IEnumerable<string> SplitToLines(this string input)
		{
			if (input == null)
			{
				yield break;
			}

			using (var reader = new StringReader(input))
			{
				string line;
				while ((line = reader.ReadLine()) != null)
				{
					yield return line;
				}
			}
		}

		public static string StripWhitespace(this string s)
		{
			// The first pass counts non-whitespace characters so the output array is sized
			// exactly; a string with no whitespace is returned as is.
			int nonWhitespaceCount = 0;
			for (int i = 0; i < s.Length; ++i)
			{
				if (!char.IsWhiteSpace(s[i])) { ++nonWhitespaceCount; }
			}

			if (nonWhitespaceCount == s.Length)
			{
				return s;
			}

			char[] output = new char[nonWhitespaceCount];
			int outputIdx = 0;
			for (int i = 0; i < s.Length; ++i)
			{
				if (!char.IsWhiteSpace(s[i])) { output[outputIdx++] = s[i]; }
			}

			return new string(output);
		}

		public static string Tail(this string x, int charCount)
		{
			// A negative charCount, or one at least the string's length, returns the whole string.
			if (x.Length <= charCount || charCount < 0)
			{
				return x;
			}

			return x.Substring(x.Length - charCount, charCount);
		}

		/// <summary>
		/// Example: "a,,b" split on ',' yields "a", "", "b". A trailing separator yields a final
		/// empty piece, and an empty string yields one "".
		/// </summary>
		public static IEnumerable<string> Split(this string str, Func<char, bool> isSeparator)
		{
			int nextPiece = 0;

			for (int c = 0; c < str.Length; c++)
			{
				if (isSeparator(str[c]))
				{
					yield return str.Substring(nextPiece, c - nextPiece);
					nextPiece = c + 1;
				}
			}

			yield return str.Substring(nextPiece);
		}

		public static string TrimMatchingQuotes(this string input, char quote)
		{
			// Requiring length 2 or more stops a lone quote character from counting as both ends.
			if ((input.Length >= 2) &&
				(input[0] == quote) && (input[input.Length - 1] == quote))
			{
				return input.Substring(1, input.Length - 2);
			}

			return input;
		}

		public static bool StartsWithNumeric(this string s)
		{
			if (s == null) throw new ArgumentNullException(nameof(s));
			if (s.Length == 0) return false;

			// Only ASCII digits count here, and StartsWithLetter likewise accepts only ASCII
			// letters.
			if (s[0] >= '0' && s[0] <= '9') return true;

			return false;
		}

		public static bool StartsWithLetter(this string s)
		{
			if (s == null) throw new ArgumentNullException(nameof(s));
			if (s.Length == 0) return false;

			if ((s[0] >= 'A' && s[0] <= 'Z') || (s[0] >= 'a' && s[0] <= 'z')) return true;

			return false;
		}

		public static bool RoughlyContains(this IList<string> list, string element)
		{
			for (int i = 0; i < list.Count; ++i)
			{
				if (StringExtensions.RoughlyEquals(list[i], element))
				{
					return true;
				}
			}

			return false;
		}

		public static string ReduceWhitespace(this string value)
		{
			var newString = new StringBuilder();
			bool previousIsWhitespace = false;

			for (int i = 0; i < value.Length; i++)
			{
				// Each run of whitespace collapses to its first character, kept as is, so a tab
				// stays a tab; leading and trailing whitespace are not trimmed.
				if (Char.IsWhiteSpace(value[i]))
				{
					if (previousIsWhitespace)
					{
						continue;
					}

					previousIsWhitespace = true;
				}
				else
				{
					previousIsWhitespace = false;
				}

				newString.Append(value[i]);
			}

			return newString.ToString();
		}

		/// <summary>
		/// Examples: "Doc" gives "Doc (1)", "Doc (1)" gives "Doc (2)", "Doc(3)" gives "Doc (4)",
		/// and "Doc (x)" gives "Doc (x) (1)" because "x" does not parse.
		/// </summary>
		public static string AssignNameADuplicateNumber(this string name)
		{
			if (name[name.Length - 1] == ')')
			{
				int j = name.Length - 2;
				string toInt = "";
				while (j >= 0 && name[j] != '(')
				{
					// Scans backward from before the ')', prepending each character so toInt keeps
					// its original order.
					toInt = toInt.Insert(0, name[j].ToString());
					j--;
				}
				if (j < 0 || !int.TryParse(toInt, out int result))
				{
					name += " (1)";
					return name;
				};
				// Cuts the trailing "(n)" together with one space before it, if present.
				name = name.Remove(j > 0 && name[j - 1] == ' ' ? j - 1 : j);
				name += " (" + (result + 1).ToString() + ")";
				return name;
			}
			else
			{
				return name + " (1)";
			}
		}

	}
}
