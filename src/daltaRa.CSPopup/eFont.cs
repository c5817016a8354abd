/*
 * Builds System.Drawing.Font objects under one shared rule: a non-empty globalFontName replaces
 * whatever family name the caller passes, and a non-zero globalFontResizer is subtracted from the
 * requested size. Otherwise the size is multiplied by globalFontSize. The overloads differ only in
 * which Font constructor arguments they forward.
 */
using System;

namespace daltaRa.CSPopup
{

	public static class eFont
	{
		/// <summary>
		/// Multiplier used only when globalFontResizer is zero; at 1.0 the requested size passes
		/// through unchanged.
		/// </summary>
		private const float globalFontSize = 1.0f;
		private static string globalFontName = "";
		/// <summary>
		/// A non-zero value takes precedence over globalFontSize; with 2.0, a request for 10
		/// becomes 8.
		/// </summary>
		private static float globalFontResizer = 0.0f;


		public static System.Drawing.Font Font(System.Drawing.FontFamily family, float emSize)
		{
			string localfont = family.Name;
			if (globalFontName != "")
			{
				localfont = globalFontName;
			}
			if (globalFontResizer != 0)
			{
				return new System.Drawing.Font(localfont, emSize - globalFontResizer);
			}
			return new System.Drawing.Font(localfont, emSize * (globalFontSize));
		}

		public static System.Drawing.Font Font(String name, float emSize)
		{
			string localfont = name;
			if (globalFontName != "")
			{
				localfont = globalFontName;
			}
			if (globalFontResizer != 0)
			{
				return new System.Drawing.Font(localfont, emSize - globalFontResizer);
			}
			return new System.Drawing.Font(localfont, emSize * globalFontSize);
		}

		public static System.Drawing.Font Font(String name, float emSize, System.Drawing.FontStyle fontStyle)
		{
			string localfont = name;
			// Only this overload clamps the size, so 0.5 becomes 1 before the resizer or
			// multiplier is applied.
			if (emSize < 1)
			{
				emSize = 1;
			}
			if (globalFontName != "")
			{
				localfont = globalFontName;
			}
			if (globalFontResizer != 0)
			{
				return new System.Drawing.Font(localfont, emSize - globalFontResizer, fontStyle);
			}

			return new System.Drawing.Font(localfont, emSize * globalFontSize, fontStyle);
		}

		public static System.Drawing.Font Font(System.Drawing.FontFamily family, float emSize, System.Drawing.FontStyle style)
		{
			string localfont = family.Name;
			if (globalFontName != "")
			{
				localfont = globalFontName;
			}
			if (globalFontResizer != 0)
			{
				return new System.Drawing.Font(localfont, emSize - globalFontResizer, style);
			}
			return new System.Drawing.Font(localfont, emSize * (globalFontSize), style);
		}

		/// <summary>
		/// Unit and character set pass through untouched; only the name and size are adjusted.
		/// </summary>
		public static System.Drawing.Font Font(String familyName, float emSize, System.Drawing.FontStyle style, System.Drawing.GraphicsUnit unit, byte gdiCharSet)
		{
			string localfont = familyName;
			if (globalFontName != "")
			{
				localfont = globalFontName;
			}
			if (globalFontResizer != 0)
			{
				return new System.Drawing.Font(localfont, emSize - globalFontResizer, style, unit, gdiCharSet);
			}
			return new System.Drawing.Font(localfont, emSize * globalFontSize, style, unit, gdiCharSet);
		}
	}
}
