/*
 * Applies fixed visual styles to the program's custom button and panel controls, and holds the
 * colors, fonts and sizes those styles read. Each Set_ method takes a control that already exists
 * and overwrites its padding, border, corner radius, fill, text layout and font in place. Several
 * of them derive corner radii from the control's current Height, so they should run after the
 * control has its final size. The nested Skin class is a tree of public static fields that these
 * methods and other code read as shared, mutable defaults. SetPanel_New is a paint routine that
 * fills a rounded background frame described by Skin.Background and clears the
 * Skin.ForceDarkBackground flag when it uses it.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

namespace daltaRa.CSPopup
{
	/// <summary>
	/// Static holder for the styling routines, so callers use Skin_1.Set_... without creating an
	/// instance; the Skin palette it reads is nested inside it.
	/// </summary>
	public static class Skin_1
	{
		/// <summary>
		/// Maps a short color code or a color name to a Color: "B" and "G" select the page menu
		/// blue and green borders, while "O" and "Y" both select the page menu orange. Any other
		/// string goes to Color.FromName, so "Red" gives the named Red. If that call throws, the
		/// method returns White instead of passing the exception on.
		/// </summary>
		private static System.Drawing.Color ConvertToColor(string myColor)
		{
			// The null-coalescing step lets a null code reach the default branch instead of making
			// the switch fail.
			switch (myColor ?? "")
			{
				case "B":
					return Skin.PageMenu.Border_Blue;
				case "G":
					return Skin.PageMenu.Border_Green;
				case "O":
				case "Y":
					return Skin.PageMenu.Border_Orange;
				default:
					try
					{
						return System.Drawing.Color.FromName(myColor);
					}
					catch
					{
						return System.Drawing.Color.White;
					}
			}
		}

		/// <summary>
		/// Styles a page menu button as a pill: a transparent body with border and text in the same
		/// color, chosen by code through ConvertToColor. With no code given it uses "B", the page
		/// menu blue.
		/// </summary>
		public static void Set_PageMenuButton_New(but_SimpleButton sender, string myColor = "B")
		{
			System.Drawing.Color color = ConvertToColor(myColor);
			sender.Padding = new System.Windows.Forms.Padding(SysTools.sn(3), 0, SysTools.sn(3), 0);
			sender.Margin = new System.Windows.Forms.Padding(4);
			sender.BorderShow = true;
			sender.BorderWidth = SysTools.sn(1);
			// The radius comes from half of the button's current height, so a button 40 high
			// passes 20.0 to SysTools.sn. The button must be sized before this call, or the
			// rounding will not match its final height.
			sender.Corners.All = SysTools.sn(sender.Height / 2d);
			// The same color sits at both ends of the border blend, positions 0 and 1, so the
			// border keeps one color along its length.
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { color, color }, new float[] { 0f, 1f });
			sender.FillType = but_SimpleButton.eFillType.Solid;
			// A transparent fill leaves only the border and the text carrying the chosen color;
			// the parent's background shows through the body.
			sender.ColorFillSolid = System.Drawing.Color.Transparent;
			sender.HLColorClickSolid = System.Drawing.Color.RoyalBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(2));
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial Narrow", SysTools.sn(11), System.Drawing.FontStyle.Bold);
			sender.ForeColor = color;
		}

		/// <summary>
		/// Switches a page menu button between its highlighted, usable state and its disabled
		/// state. Both branches set the border blend, fill, highlight line, text color and Enabled
		/// together, so the button never ends up half in one state. The fill is
		/// Skin.PageMenu.FillColor in both states.
		/// </summary>
		public static void SetPageMenuButs(but_SimpleButton but, bool HLstatus, System.Drawing.Color bordercolor = default(System.Drawing.Color))
		{
			if (HLstatus)
			{
				// default(Color) here means no border color was given, so the page menu blue is
				// used. A caller who passes Color.Empty gets the same fallback.
				if (bordercolor == default(System.Drawing.Color))
				{
					bordercolor = Skin.PageMenu.Border_Blue;
				}
				// In the highlighted state the border, the highlight line and the text all take
				// the same color.
				but.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { bordercolor, bordercolor }, new float[] { 0f, 1f });
				but.ColorFillSolid = Skin.PageMenu.FillColor;
				but.HL_LineColor = bordercolor;
				but.ForeColor = bordercolor;
				but.Enabled = true;
			}
			else
			{
				// With no color given, a disabled button's border falls back to
				// Skin.PageMenu.DisabledBorder, not the blue used when highlighted.
				if (bordercolor == default(System.Drawing.Color))
				{
					bordercolor = Skin.PageMenu.DisabledBorder;
				}
				but.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { bordercolor, bordercolor }, new float[] { 0f, 1f });
				but.ColorFillSolid = Skin.PageMenu.FillColor;
				but.HL_LineColor = System.Drawing.Color.Transparent;
				// DisabledForeColor is declared as object, so this unboxing cast needs it to still
				// hold a Color. Anything else stored there throws InvalidCastException here.
				but.ForeColor = (System.Drawing.Color)Skin.PageMenu.DisabledForeColor;
				// Turning Enabled off together with the color change keeps a button that looks
				// disabled from also taking clicks.
				but.Enabled = false;
			}
		}

		/// <summary>
		/// Styles a help button with no border and a fixed radius raw value of 10. It clears both
		/// text fields, so any label or glyph must be set after this call. Its text draws in
		/// Goldenrod with a Gold click highlight.
		/// </summary>
		public static void Set_VarsHelpButton_New(but_SimpleButton sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = SysTools.sn(1);
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Horizontal;
			// Three colors are paired with three positions, so DarkGray peaks a little past the
			// start (about 17% along) between two Gray ends. Any change to the color list needs a
			// matching change to the position list.
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] {
				System.Drawing.Color.Gray,
				System.Drawing.Color.DarkGray,
				System.Drawing.Color.Gray
			}, new float[] {
				0f,
				0.1708185f,
				1f
			});
			sender.Corners.All = SysTools.sn(10);
			sender.FillType = but_SimpleButton.eFillType.Solid;
			sender.ColorFillSolid = System.Drawing.Color.Transparent;
			sender.HLColorClickSolid = System.Drawing.Color.Gold;
			sender.Text = "";
			sender.AuxText = "";
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(12f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.Goldenrod;
		}

		/// <summary>
		/// Styles a main menu tile: a borderless DarkGray rounded block with white bold text. Its
		/// highlight uses the List style.
		/// </summary>
		public static void Set_MainMenuButton_New(but_SimpleButton sender)
		{
			sender.Style = but_SimpleButton.eStyle.Button;
			sender.HLStyle = but_SimpleButton.eHLStyle.List;
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(4);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.Corners.All = SysTools.sn(20);
			sender.FillType = but_SimpleButton.eFillType.Solid;
			sender.ColorFillSolid = Skin.DarkGray;
			sender.HLColorClickSolid = System.Drawing.Color.RoyalBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			// Overlay together with BottomCenter places the caption on top of the button image
			// along its bottom edge, instead of beside it.
			sender.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(2));
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(11f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Styles a rectangle-shaped outlined button whose border and text share borderColor, or
		/// White when none is given. The text turns white when highlighted.
		/// </summary>
		public static void Set_SimpleButton_New(but_SimpleButton sender, System.Drawing.Color borderColor = default(System.Drawing.Color))
		{
			if (borderColor == default(System.Drawing.Color))
			{
				borderColor = System.Drawing.Color.White;
			}
			sender.Shape = but_SimpleButton.eShape.Rectangle;
			sender.HLStyle = but_SimpleButton.eHLStyle.Normal;
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = true;
			sender.BorderWidth = SysTools.sn(2);
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { borderColor, borderColor }, new float[] { 0f, 1f });
			// As in the page menu button, the radius is half the current height passed through
			// SysTools.sn, so the height must already be final.
			sender.Corners.All = SysTools.sn(sender.Height / 2d);
			sender.FillType = but_SimpleButton.eFillType.Solid;
			sender.ColorFillSolid = System.Drawing.Color.Transparent;
			sender.HLColorClickSolid = System.Drawing.Color.RoyalBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(2));
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial Narrow", SysTools.sn(11), System.Drawing.FontStyle.Bold);
			sender.ForeColor = borderColor;
			sender.HLForecolor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Short form that styles a function button with the Skin.FuncButtons palette: Border for
		/// the border, BackColor for the fill and ForeColor as the third color argument. rad = -1
		/// asks for a radius derived from the height.
		/// </summary>
		public static void Set_FunctionButton_New(but_SimpleButton sender, int rad = -1)
		{
			Set_FunctionButton_New(sender, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor);
		}

		/// <summary>
		/// Full function button style with a solid bgColor fill, a one-color bColor border and a
		/// gray gradient border for the disabled state. It clears Text and AuxText, so labels must
		/// be assigned after this call.
		/// </summary>
		public static void Set_FunctionButton_New(but_SimpleButton sender, int rad, System.Drawing.Color bColor, System.Drawing.Color bgColor, System.Drawing.Color fColor)
		{
			sender.Shape = but_SimpleButton.eShape.Rectangle;
			sender.HLStyle = but_SimpleButton.eHLStyle.Normal;
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.BorderShow = true;
			sender.BorderWidth = SysTools.sn(1);
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { bColor, bColor }, new float[] { 0f, 1f });
			// A radius of -1 means derive it from the height: Math.Round(Height/2 - 0.5) with
			// round-half-to-even, so height 40 gives 19.5 → 20, 41 gives 20 and 39 gives 19. A
			// requested radius larger than half the height is clamped instead. Any other value is
			// used as given.
			if (rad == -1)
			{
				rad = (int)Math.Round(sender.Height / 2d - 0.5);
			}
			else if (rad > sender.Height / 2d)
			{
				// Clamping example: height 40 with rad 30 gives Round(20) - 1 = 19, and height 41
				// gives Round(20.5) = 20 (half to even), minus 1 = 19. The result stays below half
				// the height.
				rad = (int)Math.Round(sender.Height / 2d) - 1;
			}
			// All four corners get the same radius through a new CornersProperty, replacing the
			// previous corners object instead of editing it.
			sender.Corners = new CornersProperty(rad, rad, rad, rad);
			// The disabled border runs from LightGray to DarkGray regardless of bColor, so
			// disabled buttons look the same whatever their enabled color.
			sender.DisBorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { System.Drawing.Color.LightGray, System.Drawing.Color.DarkGray }, new float[] { 0f, 1f });
			sender.ColorFillSolid = bgColor;
			sender.FillType = but_SimpleButton.eFillType.Solid;
			sender.HLColorClickSolid = System.Drawing.Color.RoyalBlue;
			sender.Text = "";
			sender.AuxText = "";
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(2);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(10f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Styles the task list editor panel: no border, a raw radius of 10 and the ListEditor
		/// panel fill. Its only differences from Set_TaskVarsEditor are the corner radius and the
		/// fill color.
		/// </summary>
		public static void Set_TaskListEditor(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { System.Drawing.Color.Transparent, System.Drawing.Color.Transparent }, new float[] { 0f, 1f });
			sender.Corners.All = SysTools.sn(10);
			sender.ColorFillSolid = Skin.Editor.ListEditor.Panel;
			sender.Font = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Regular);
			sender.ForeColor = System.Drawing.Color.AliceBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.TopCenter;
		}

		/// <summary>
		/// Same layout as the list editor panel, but the radius is Skin.Panels.PanelCornerRadius
		/// and the fill is the VarsEditor panel color.
		/// </summary>
		public static void Set_TaskVarsEditor(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { System.Drawing.Color.Transparent, System.Drawing.Color.Transparent }, new float[] { 0f, 1f });
			// PanelCornerRadius already holds the result of SysTools.sn(30), so it is assigned
			// directly and not passed through sn again.
			sender.Corners.All = Skin.Panels.PanelCornerRadius;
			sender.ColorFillSolid = Skin.Editor.VarsEditor.Panel;
			sender.Font = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Regular);
			sender.ForeColor = System.Drawing.Color.AliceBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.TopCenter;
		}

		/// <summary>
		/// Makes a panel fully see-through: transparent fill and back color, no border and square
		/// corners. Only its black text draws.
		/// </summary>
		public static void Set_SimplePanel_New(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { System.Drawing.Color.Transparent, System.Drawing.Color.Transparent }, new float[] { 0f, 1f });
			sender.Corners.All = 0;
			sender.ColorFillSolid = System.Drawing.Color.Transparent;
			sender.BackColor = System.Drawing.Color.Transparent;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(10f), System.Drawing.FontStyle.Regular);
			sender.ForeColor = System.Drawing.Color.Black;
		}

		/// <summary>
		/// Styles a borderless rounded list panel whose fill is the caller's parentColor, so the
		/// panel blends into whatever it sits on. Set_CheckListPanel_New below sets exactly the
		/// same properties.
		/// </summary>
		public static void Set_ListPanel_New(pnl_SimplePanel sender, System.Drawing.Color parentColor)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.Corners.All = SysTools.sn(20);
			sender.ColorFillSolid = parentColor;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(10f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.Black;
		}

		public static void Set_CheckListPanel_New(pnl_SimplePanel sender, System.Drawing.Color parentColor)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = false;
			sender.BorderWidth = 0;
			sender.Corners.All = SysTools.sn(20);
			sender.ColorFillSolid = parentColor;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(10f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.Black;
		}

		/// <summary>
		/// Standard bordered panel: width, border blend, radius and fill all come from Skin.Panels.
		/// Editing those fields changes every panel styled through this method afterwards.
		/// </summary>
		public static void Set_Panel_New(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderShow = true;
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.Corners.All = Skin.Panels.PanelCornerRadius;
			sender.ColorFillSolid = Skin.Panels.PanelColor;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(10f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.Black;
		}

		/// <summary>
		/// Builds on the short Set_FunctionButton_New, so it takes the FuncButtons colors and the
		/// height-derived radius. It then turns off CanLock and replaces the text layout with a
		/// 12-point font. The order matters: run the other way, the function button call would
		/// reset the font to 10.
		/// </summary>
		public static void Set_DialogButton_New(but_SimpleButton sender)
		{
			Set_FunctionButton_New(sender, -1);
			sender.CanLock = false;
			sender.Text = "";
			sender.AuxText = "";
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay;
			sender.TextMargin = new System.Windows.Forms.Padding(2);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.Font = eFont.Font("Arial", SysTools.sn(12f), System.Drawing.FontStyle.Bold);
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Dialog panel with the Skin.Panels border and the dialog message fill. The corner radius
		/// is the shared PanelCornerRadius value, and text starts at the top behind a 12 margin on
		/// each side.
		/// </summary>
		public static void Set_Dialog_New(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderShow = true;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.Corners.All = Skin.Panels.PanelCornerRadius;
			sender.ColorFillSolid = Skin.Dialog.DialogMessagePanel;
			sender.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(12), SysTools.sn(12), SysTools.sn(12), SysTools.sn(12));
			sender.Font = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Bold);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Differs from Set_Dialog_New only in building a fresh CornersProperty from
		/// SysTools.sn(30) instead of setting Corners.All from the shared radius.
		/// </summary>
		public static void Set_DialogMessage_New(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderShow = true;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.Corners = new CornersProperty(SysTools.sn(30));
			sender.ColorFillSolid = Skin.Dialog.DialogMessagePanel;
			sender.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(12), SysTools.sn(12), SysTools.sn(12), SysTools.sn(12));
			sender.Font = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Bold);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Note panel: the same frame and text layout as the dialog message panel, but filled with
		/// the general panel color.
		/// </summary>
		public static void Set_DialogNote_New(pnl_SimplePanel sender)
		{
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderShow = true;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.Corners = new CornersProperty(SysTools.sn(30));
			sender.ColorFillSolid = Skin.Panels.PanelColor;
			sender.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(12), SysTools.sn(12), SysTools.sn(12), SysTools.sn(12));
			sender.Font = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Bold);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.ForeColor = System.Drawing.Color.White;
		}

		/// <summary>
		/// Styles a busy or waiting display in Task style: a DeepSkyBlue body with dark blue main
		/// and auxiliary text. AuxSpacePercent is set to 0.
		/// </summary>
		public static void Set_WaitDisplay_New(pnl_SimplePanel sender)
		{
			sender.Style = pnl_SimplePanel.eStyle.Task;
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderShow = true;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			// Short panels get a radius from their height, Round(Height/2 - 0.5), so a height of
			// 24 gives 11.5 → 12 and 25 gives 12. A height of 30 or more uses the fixed
			// SysTools.sn(30) radius.
			if (sender.Height < 30)
			{
				sender.Corners.All = (int)Math.Round(sender.Height / 2d - 0.5);
			}
			else
			{
				sender.Corners = new CornersProperty(SysTools.sn(30));
			}
			sender.ColorFillSolid = System.Drawing.Color.DeepSkyBlue;
			sender.ForeColor = System.Drawing.Color.DarkBlue;
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(SysTools.sn(12), SysTools.sn(12), SysTools.sn(12), SysTools.sn(12));
			sender.Font = eFont.Font("Calibri", SysTools.sn(16), System.Drawing.FontStyle.Bold);
			sender.AuxFont = eFont.Font("Calibri", SysTools.sn(14), System.Drawing.FontStyle.Regular);
			sender.AuxTextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.AuxForeColor = System.Drawing.Color.DarkBlue;
			sender.AuxTextMargin = new System.Windows.Forms.Padding(0, SysTools.sn(2), 0, 0);
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.AuxSpacePercent = 0f;
		}

		/// <summary>
		/// Styles an information strip in Vars style: an orange body, a large "i" set in the
		/// Webdings font as the main text, and the message carried in AuxText, which takes 95% of
		/// the space. AuxText starts empty.
		/// </summary>
		public static void Set_InfoPanel_New(pnl_SimplePanel sender)
		{
			sender.Style = pnl_SimplePanel.eStyle.Vars;
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.BorderWidth = Skin.Panels.PanelBorderWidth;
			sender.BorderShow = true;
			sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight;
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			// Corners.All has to be set before the two left corners; setting it afterwards would
			// overwrite them.
			sender.Corners.All = SysTools.sn(5);
			// The left side is rounded to about half the height, so a height of 50 gives
			// Round(24.5) = 24 (half to even), while the right corners keep the small radius.
			sender.Corners.UpperLeft = (int)Math.Round(sender.Height * 0.5 - 0.5);
			sender.Corners.LowerLeft = (int)Math.Round(sender.Height * 0.5 - 0.5);
			sender.ColorFillSolid = Skin.Information.DialogPanel;
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
			sender.ForeColor = Skin.LightBlack;
			sender.Font = eFont.Font("Webdings", SysTools.sn(25), System.Drawing.FontStyle.Regular);
			sender.Text = "i";
			sender.AuxTextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			sender.AuxFont = eFont.Font("Arial", SysTools.sn(12), System.Drawing.FontStyle.Bold);
			sender.AuxForeColor = Skin.LightBlack;
			sender.AuxSpacePercent = 95f;
			sender.TextMargin = new System.Windows.Forms.Padding(0, 4, 0, 0);
			sender.AuxText = "";
		}

		/// <summary>
		/// Paint handler that fills the rounded background frame for a form using the geometry
		/// stored in Skin.Background. owner must be a Form: its Name and the ForceDarkBackground
		/// flag choose between the dark and the light vertical gradient.
		/// </summary>
		public static void SetPanel_New(object owner, System.Windows.Forms.PaintEventArgs e)
		{
			// The rectangle is inset by the border width on every side, so left 10, border 2 and
			// width 300 give x 12 and width 296. With every frame field still at its initial 0 the
			// rectangle is empty.
			System.Drawing.RectangleF rect = new System.Drawing.RectangleF(
				(float)(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth),
				(float)(Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth),
				(float)(Skin.Background.FrameSize_Width - Skin.Background.Frame_BorderWidth * 2),
				(float)(Skin.Background.FrameSize_Height - Skin.Background.Frame_BorderWidth * 2));
			System.Drawing.Drawing2D.ColorBlend blend = new System.Drawing.Drawing2D.ColorBlend();
			// The path is built before the try block, so a failure in Helpers.GetRoundedRectPath
			// reaches the caller instead of the catch below.
			System.Drawing.Drawing2D.GraphicsPath path = Helpers.GetRoundedRectPath(rect, Skin.Background.Frame_Corners, false);
			try
			{
				// The White/White end colors are placeholders that the InterpolationColors
				// assignment below replaces.
				using (System.Drawing.Drawing2D.LinearGradientBrush brush = new System.Drawing.Drawing2D.LinearGradientBrush(rect, System.Drawing.Color.White, System.Drawing.Color.White, System.Drawing.Drawing2D.LinearGradientMode.Vertical))
				{
					// A form named "BaseDeckForm" always gets the dark gradient. Any other form
					// gets it only while Skin.ForceDarkBackground is set.
					if (((System.Windows.Forms.Form)owner).Name == "BaseDeckForm" || Skin.ForceDarkBackground)
					{
						blend.Colors = new System.Drawing.Color[] { Skin.Background.BGColor_DarkFrameBlendtop, Skin.Background.BGColor_DarkFrameBlendBottom };
						// The flag is cleared as soon as it is used, so forcing the dark
						// background lasts for one paint. Callers must set it again before each
						// repaint that should stay dark.
						Skin.ForceDarkBackground = false;
					}
					else
					{
						blend.Colors = new System.Drawing.Color[] { Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom };
					}
					// Two positions, 0 and 1, match the two colors, running from the top color to
					// the bottom color across the frame height.
					blend.Positions = new float[] { 0f, 1f };
					brush.InterpolationColors = blend;
					e.Graphics.FillPath(brush, path);
				}
			}
			catch
			{
				// Any failure in the cast, brush setup or fill calls
				// daltaRa.Common.Sound.Exception and is not rethrown, so the paint cycle carries
				// on.
				daltaRa.Common.Sound.Exception();
			}
		}

		/// <summary>
		/// Styles a data display panel in Task style, fixed with Locked. It has a thin rounded
		/// border and an invisible left highlight line with set gaps and width. Each color argument
		/// left at default(Color) falls back: the border to DarkestGray, and both text colors to
		/// Black.
		/// </summary>
		public static void Set_DataPanel_V_New(pnl_SimplePanel sender, System.Drawing.Color BorderColor = default(System.Drawing.Color), System.Drawing.Color Forecolor = default(System.Drawing.Color), System.Drawing.Color AuxForecolor = default(System.Drawing.Color))
		{
			if (BorderColor == default(System.Drawing.Color))
			{
				BorderColor = Skin.DarkestGray;
			}
			if (Forecolor == default(System.Drawing.Color))
			{
				Forecolor = System.Drawing.Color.Black;
			}
			if (AuxForecolor == default(System.Drawing.Color))
			{
				AuxForecolor = System.Drawing.Color.Black;
			}
			sender.Padding = new System.Windows.Forms.Padding(0);
			sender.Margin = new System.Windows.Forms.Padding(0);
			sender.Style = pnl_SimplePanel.eStyle.Task;
			// Locked is set alongside the Task style here; the other panel styles in this file
			// leave it as it was.
			sender.Locked = true;
			sender.BorderShow = true;
			sender.BorderWidth = SysTools.sn(2);
			sender.BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			sender.BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] { BorderColor, BorderColor }, new float[] { 0f, 1f });
			sender.Corners.All = SysTools.sn(3);
			sender.HL_HLineGap = SysTools.sn(7);
			sender.HL_VLineGap = SysTools.sn(5);
			sender.HL_LineWidth = SysTools.sn(5);
			// The highlight line is placed on the left and sized here but starts Transparent, so
			// it shows only once other code sets HL_LineColor.
			sender.HL_Linepos = pnl_SimplePanel.Line_Pos.Left;
			sender.HL_LineColor = System.Drawing.Color.Transparent;
			sender.ColorFillSolid = System.Drawing.Color.Transparent;
			sender.Text = "";
			sender.AuxText = "";
			sender.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			sender.TextMargin = new System.Windows.Forms.Padding(0);
			// AuxSpacePercent 60 gives the auxiliary text a larger share than the main text, which
			// is also why AuxFont (10) is larger than Font (8).
			sender.AuxSpacePercent = 60f;
			sender.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault;
			sender.AuxFont = eFont.Font("Arial Bold", SysTools.sn(10f), System.Drawing.FontStyle.Regular);
			sender.Font = eFont.Font("Arial Bold", SysTools.sn(8f), System.Drawing.FontStyle.Regular);
			sender.ForeColor = Forecolor;
			sender.AuxForeColor = AuxForecolor;
		}

		/// <summary>
		/// A mid gray, RGB 70,70,70, exposed as a mutable public static field on Skin_1, outside
		/// the Skin palette.
		/// </summary>
		public static System.Drawing.Color bg_color = System.Drawing.Color.FromArgb(70, 70, 70);

		/// <summary>
		/// Palette of shared styling defaults grouped into nested classes. Color and int fields are
		/// value types, so a field set from another field gets a copy at initialization and does
		/// not follow later changes to its source.
		/// </summary>
		public class Skin
		{
			/// <summary>
			/// Builds a two-stop blend from bc to bc2 at positions 0 and 1. When bc2 is omitted it
			/// is set to bc, giving a single-color border.
			/// </summary>
			public static DaltaraControlClass BorderColor(System.Drawing.Color bc, System.Drawing.Color bc2 = default(System.Drawing.Color))
			{
				if (bc2 == default(System.Drawing.Color))
				{
					bc2 = bc;
				}
				return new DaltaraControlClass(new System.Drawing.Color[] { bc, bc2 }, new float[] { 0f, 1f });
			}

			//**************************************************************************************************
			//******   Color Definitions                                           *****************************
			//**************************************************************************************************
			public static System.Drawing.Color FormTransparencyKey = System.Drawing.Color.FromArgb(Convert.ToInt32(251), Convert.ToInt32(250), Convert.ToInt32(249));
			        //Transparency color definition

			public static System.Drawing.Color Orange = System.Drawing.Color.FromArgb(Convert.ToInt32(255), Convert.ToInt32(163), Convert.ToInt32(0));

			public static System.Drawing.Color DarkOrange = System.Drawing.Color.DarkOrange;

			public static System.Drawing.Color DarkestOrange = System.Drawing.Color.FromArgb(Convert.ToInt32(200), Convert.ToInt32(100), Convert.ToInt32(0));

			public static System.Drawing.Color DarkBlue = System.Drawing.Color.FromArgb(Convert.ToInt32(26), Convert.ToInt32(40), Convert.ToInt32(87));

			public static System.Drawing.Color Red = System.Drawing.Color.Red;

			public static System.Drawing.Color Green = System.Drawing.Color.FromArgb(Convert.ToInt32(139), Convert.ToInt32(197), Convert.ToInt32(63));

			public static System.Drawing.Color LightGray = System.Drawing.Color.FromArgb(Convert.ToInt32(208), Convert.ToInt32(210), Convert.ToInt32(211));

			public static System.Drawing.Color FeintGray = System.Drawing.Color.FromArgb(Convert.ToInt32(215), Convert.ToInt32(215), Convert.ToInt32(215));

			public static System.Drawing.Color FeintestGray = System.Drawing.Color.FromArgb(Convert.ToInt32(235), Convert.ToInt32(235), Convert.ToInt32(235));

			public static System.Drawing.Color Gray = System.Drawing.Color.FromArgb(Convert.ToInt32(146), Convert.ToInt32(148), Convert.ToInt32(151));

			public static System.Drawing.Color MidGray = System.Drawing.Color.FromArgb(Convert.ToInt32(128), Convert.ToInt32(129), Convert.ToInt32(132));

			public static System.Drawing.Color DarkGray = System.Drawing.Color.FromArgb(Convert.ToInt32(98), Convert.ToInt32(99), Convert.ToInt32(102));

			public static System.Drawing.Color MenuPanelGray = System.Drawing.Color.FromArgb(Convert.ToInt32(115), Convert.ToInt32(115), Convert.ToInt32(120));

			public static System.Drawing.Color FuncGray = System.Drawing.Color.FromArgb(Convert.ToInt32(80), Convert.ToInt32(80), Convert.ToInt32(80));

			public static System.Drawing.Color DarkestGray = System.Drawing.Color.FromArgb(Convert.ToInt32(60), Convert.ToInt32(60), Convert.ToInt32(60));

			public static System.Drawing.Color PullDownGray = System.Drawing.Color.FromArgb(Convert.ToInt32(50), Convert.ToInt32(50), Convert.ToInt32(50));

			public static System.Drawing.Color LightBlack = System.Drawing.Color.FromArgb(Convert.ToInt32(35), Convert.ToInt32(31), Convert.ToInt32(32));

			public static System.Drawing.Color Black = System.Drawing.Color.FromArgb(Convert.ToInt32(10), Convert.ToInt32(10), Convert.ToInt32(11));

			public static System.Drawing.Color LightestWhite = System.Drawing.Color.FromArgb(Convert.ToInt32(250), Convert.ToInt32(250), Convert.ToInt32(250));

			public static System.Drawing.Color LightWhite = System.Drawing.Color.FromArgb(Convert.ToInt32(220), Convert.ToInt32(220), Convert.ToInt32(220));

			public static System.Drawing.Color DisabledColor = System.Drawing.Color.FromArgb(Convert.ToInt32(208), Convert.ToInt32(210), Convert.ToInt32(211));

			/// <summary>
			/// Static initializers run in textual order, so DarkestGray, declared above, already
			/// holds its value when it is copied here.
			/// </summary>
			public static System.Drawing.Color DarkDisabledColor = Skin.DarkestGray;

			/// <summary>
			/// One-shot request for the dark frame gradient; SetPanel_New clears it after one use.
			/// </summary>
			public static bool ForceDarkBackground = false;

			public static System.Drawing.Color LightOrange = System.Drawing.Color.FromArgb(Convert.ToInt32(155), Convert.ToInt32(63), Convert.ToInt32(0));
			//Dark orange in transparent mode

			public static int DefaultLinkLineWidth = SysTools.sn(7);

			//****** Logo Defaults
			public class daltaRaLogo
			{
				/// <summary>
				/// The logo colors are the source for the PageMenu blue and orange border fields
				/// further down.
				/// </summary>
				public static System.Drawing.Color Orange = System.Drawing.Color.FromArgb(Convert.ToInt32(252), Convert.ToInt32(163), Convert.ToInt32(0));

				public static System.Drawing.Color Blue = System.Drawing.Color.FromArgb(Convert.ToInt32(26), Convert.ToInt32(40), Convert.ToInt32(87));

				public static System.Drawing.Color Gray = System.Drawing.Color.FromArgb(Convert.ToInt32(128), Convert.ToInt32(129), Convert.ToInt32(132));
			}

			//****************************************************************************
			//******        Background color        *******************************
			//****************************************************************************
			public class Background
			{
				/// <summary>
				/// Frame geometry read by SetPanel_New. All of it starts at 0 and has to be filled
				/// in by other code before the background is painted.
				/// </summary>
				public static int FramePos_top = 0;

				public static int FramePos_left = 0;

				public static int FramePos_right = 0; //Always left + width

				public static int FramePos_bottom = 0; //Always top + height

				public static int FrameSize_Height = 0;

				public static int FrameSize_Width = 0;

				public static int Frame_BorderWidth = 0;

				/// <summary>
				/// Backing store for Frame_Corners, built once from SysTools.sn(23) when Background
				/// is first used.
				/// </summary>
				private static CornersProperty m_Frame_Corners = new CornersProperty(SysTools.sn(23)); //Background Corners

				/// <summary>
				/// Read-only property: callers cannot replace the corners object, but
				/// Help.PanelCornerRadius copies its All value when Help is initialized.
				/// </summary>
				public static CornersProperty Frame_Corners {
					get { return m_Frame_Corners; }
				}

				//Background colors
				public static System.Drawing.Color BGColor_Rad1 = System.Drawing.Color.FromArgb(Convert.ToInt32(200), Convert.ToInt32(200), Convert.ToInt32(200));

				public static System.Drawing.Color BGColor_Rad2 = System.Drawing.Color.FromArgb(Convert.ToInt32(247), Convert.ToInt32(247), Convert.ToInt32(247));

				public static System.Drawing.Color BGColor_Rad3 = System.Drawing.Color.FromArgb(Convert.ToInt32(255), Convert.ToInt32(255), Convert.ToInt32(255));

				//Frame colors
				public static System.Drawing.Color BGColor_FrameEdgeBlend = System.Drawing.Color.Transparent;

				public static System.Drawing.Color BGColor_FrameEdge = System.Drawing.Color.FromArgb(Convert.ToInt32(130), Convert.ToInt32(130), Convert.ToInt32(130));

				/// <summary>
				/// Top and bottom colors of the light frame gradient that SetPanel_New uses for
				/// ordinary forms.
				/// </summary>
				public static System.Drawing.Color BGColor_FrameBlendtop = System.Drawing.Color.FromArgb(Convert.ToInt32(255), Convert.ToInt32(255), Convert.ToInt32(255));

				public static System.Drawing.Color BGColor_FrameBlendBottom = System.Drawing.Color.FromArgb(Convert.ToInt32(220), Convert.ToInt32(220), Convert.ToInt32(220));

				/// <summary>
				/// Darker top and bottom pair used for the "BaseDeckForm" form or when the dark
				/// background is forced.
				/// </summary>
				public static System.Drawing.Color BGColor_DarkFrameBlendtop = System.Drawing.Color.FromArgb(Convert.ToInt32(220), Convert.ToInt32(220), Convert.ToInt32(220));

				public static System.Drawing.Color BGColor_DarkFrameBlendBottom = System.Drawing.Color.FromArgb(Convert.ToInt32(185), Convert.ToInt32(185), Convert.ToInt32(185));

				public static string BackGround_FilePath = null;
				//Directory where background files and used to be stored
			}

			//Other General defaults
			public class General
			{
				/// <summary>
				/// General disabled-state colors; the text and border colors copy DarkestGray.
				/// </summary>
				public static System.Drawing.Color DisabledText = Skin.DarkestGray;

				public static System.Drawing.Color DisabledButton = System.Drawing.Color.DimGray;

				public static System.Drawing.Color DisabledBorder = Skin.DarkestGray;
			}

			//****************************************************************************
			//******          Header          *******************************
			//****************************************************************************
			public class Header
			{
				/// <summary>
				/// Header text colors and button size and spacing values, the sizes passed through
				/// SysTools.sn when Header is initialized.
				/// </summary>
				public static System.Drawing.Color TextColor = System.Drawing.Color.Black;

				public static System.Drawing.Color AuxTextColor = Skin.LightBlack;

				public static int buttonSize_new = SysTools.sn(40);

				public static int buttonSpacing_new = SysTools.sn(10);
			}

			//****************************************************************************
			//******          Dialog          *******************************
			//****************************************************************************
			public class Dialog
			{
				/// <summary>
				/// Fill used by Set_Dialog_New and Set_DialogMessage_New.
				/// </summary>
				public static System.Drawing.Color DialogMessagePanel = System.Drawing.Color.FromArgb(Convert.ToInt32(128), Convert.ToInt32(129), Convert.ToInt32(150));
			}

			public class Information
			{
				/// <summary>
				/// Copies Skin.Orange; Set_InfoPanel_New uses it as the info strip fill.
				/// </summary>
				public static System.Drawing.Color DialogPanel = Skin.Orange;
			}

			//****************************************************************************
			//******          Login buttons          *******************************
			//****************************************************************************
			public class Login
			{
			}

			//****************************************************************************
			//******          Tool buttons          *******************************
			//****************************************************************************
			public class Tools
			{
				public static System.Drawing.Color HLColor = System.Drawing.Color.RoyalBlue; //transparent mode hl
			}

			//****************************************************************************
			//******          Help          *******************************
			//****************************************************************************
			public class Help
			{
				public static System.Drawing.Color FrameColor = System.Drawing.Color.FromArgb(Convert.ToInt32(128), Convert.ToInt32(129), Convert.ToInt32(150));

				/// <summary>
				/// Copies Panels.PanelColor when Help is initialized, so changing Panels.PanelColor
				/// later does not change this value.
				/// </summary>
				public static System.Drawing.Color PanelColor = Skin.Panels.PanelColor;

				public static DaltaraControlClass PanelBorderBlend = new DaltaraControlClass(new System.Drawing.Color[] {
					System.Drawing.Color.White,
					System.Drawing.Color.White
				}, new float[] {
					Convert.ToSingle(0),
					1
				});

				public static int PanelBorderWidth = SysTools.sn(1);

				/// <summary>
				/// An int copy of the background frame's All radius taken at initialization; it
				/// does not follow later changes to Frame_Corners.
				/// </summary>
				public static int PanelCornerRadius = Skin.Background.Frame_Corners.All;

				public static System.Drawing.Color HelpPageBackColor = System.Drawing.Color.WhiteSmoke;
			}

			//****************************************************************************
			//******           Panel            *******************************
			//****************************************************************************
			public class Panels
			{
				/// <summary>
				/// PanelColor is the fill for Set_Panel_New and Set_DialogNote_New, and the source
				/// that Help.PanelColor copies.
				/// </summary>
				public static System.Drawing.Color PanelColor = Skin.DarkGray;

				public static System.Drawing.Color LightPanelColor = System.Drawing.Color.FromArgb(Convert.ToInt32(150), Convert.ToInt32(150), Convert.ToInt32(150));

				/// <summary>
				/// Light border blend with one color at both stops. Set_Panel_New, the three dialog
				/// styles, Set_WaitDisplay_New and Set_InfoPanel_New assign this same field to
				/// their BorderFillBlend.
				/// </summary>
				public static DaltaraControlClass PanelBorderBlendLight = new DaltaraControlClass(new System.Drawing.Color[] {
					Skin.LightWhite,
					Skin.LightWhite
				}, new float[] {
					Convert.ToSingle(0),
					1
				});

				public static DaltaraControlClass PanelBorderBlendDark = new DaltaraControlClass(new System.Drawing.Color[] {
					Skin.DarkGray,
					Skin.DarkGray
				}, new float[] {
					Convert.ToSingle(0),
					1
				});

				public static DaltaraControlClass PanelBorderBlendDarkest = new DaltaraControlClass(new System.Drawing.Color[] {
					Skin.DarkestGray,
					Skin.DarkestGray
				}, new float[] {
					Convert.ToSingle(0),
					1
				});

				/// <summary>
				/// Border width shared by the bordered panel styles above.
				/// </summary>
				public static int PanelBorderWidth = SysTools.sn(2);

				/// <summary>
				/// Radius used directly by Set_TaskVarsEditor, Set_Panel_New and Set_Dialog_New; it
				/// already holds the SysTools.sn result.
				/// </summary>
				public static int PanelCornerRadius = SysTools.sn(30);
			}

			/// <summary>
			/// Colors for the page menu buttons, read by ConvertToColor and SetPageMenuButs.
			/// </summary>
			public class PageMenu
			{
				public static System.Drawing.Color FillColor = System.Drawing.Color.Transparent;

				/// <summary>
				/// Blue and orange are copied from daltaRaLogo when PageMenu is initialized; green
				/// is the framework's DarkGreen.
				/// </summary>
				public static System.Drawing.Color Border_Blue = Skin.daltaRaLogo.Blue;

				public static System.Drawing.Color Border_Green = System.Drawing.Color.DarkGreen;

				public static System.Drawing.Color Border_Orange = Skin.daltaRaLogo.Orange;

				public static System.Drawing.Color DisabledBorder = System.Drawing.Color.Black;

				public static System.Drawing.Color HLBackColor = System.Drawing.Color.RoyalBlue;

				/// <summary>
				/// Stored as object holding a boxed DisabledColor; SetPageMenuButs unboxes it as a
				/// Color, so only Color values may be placed here.
				/// </summary>
				public static object DisabledForeColor = Skin.DisabledColor; //(208,210,211)

				public static System.Drawing.Color ForeColor = Skin.LightBlack;

				public static System.Drawing.Color SelectedForeColor = Skin.LightestWhite;
			}

			//****************************************************************************
			//******          Function buttons          *******************************
			//****************************************************************************
			public class FuncButtons
			{
				/// <summary>
				/// BackColor, Border and ForeColor are the three colors the short
				/// Set_FunctionButton_New passes to the full overload.
				/// </summary>
				public static System.Drawing.Color BackColor = Skin.FuncGray;

				public static System.Drawing.Color Border = Skin.Orange;

				public static System.Drawing.Color HLBackColor = Skin.Green;

				public static System.Drawing.Color ForeColor = Skin.LightestWhite;

				public static System.Drawing.Color AuxForeColor = Skin.LightWhite;

				public static System.Drawing.Color SelectedForeColor = Skin.LightestWhite;

				public static System.Drawing.Color SelectedAuxForeColor = Skin.LightestWhite;
			}

			//****************************************************************************
			//******          List buttons and List panels          *******************************
			//****************************************************************************
			public class List
			{
				/// <summary>
				/// Colors for list buttons and list panels, mostly copied from the shared grays and
				/// whites above.
				/// </summary>
				public static System.Drawing.Color Button = Skin.DarkestGray;

				public static System.Drawing.Color HLColor = Skin.Green;

				public static System.Drawing.Color HLColor_Disp = System.Drawing.Color.RoyalBlue;

				public static System.Drawing.Color Border = Skin.LightestWhite;

				public static System.Drawing.Color HLBorder = Skin.DarkestGray;

				public static System.Drawing.Color ForeColor = Skin.LightestWhite;

				public static System.Drawing.Color AuxForeColor = Skin.LightWhite;

				public static System.Drawing.Color SelectedForeColor = Skin.LightestWhite;

				public static System.Drawing.Color SelectedAuxForeColor = Skin.LightestWhite;
			}

			public class KeyBoard
			{
				public static System.Drawing.Color KB_BackColor = System.Drawing.Color.DarkGray;

				/// <summary>
				/// A shared keyboard corners object built once from SysTools.sn(5).
				/// </summary>
				public static CornersProperty KB_Corners = new CornersProperty(SysTools.sn(5));

				/// <summary>
				/// ControlPaint.Dark darkens DarkGray by the 0.1 factor once, when KeyBoard is
				/// initialized.
				/// </summary>
				public static System.Drawing.Color KBKey_Color = System.Windows.Forms.ControlPaint.Dark(System.Drawing.Color.DarkGray, 0.1f);

				public static System.Drawing.Color KBKey_Border = Skin.LightGray;

				public static int KBKey_BorderWidth = SysTools.sn(2);

				/// <summary>
				/// The right and bottom margins match the BottomRight text alignment below, keeping
				/// key labels off the corner they are drawn toward.
				/// </summary>
				public static System.Windows.Forms.Padding KBKey_TextMargin = new System.Windows.Forms.Padding(Convert.ToInt32(0), Convert.ToInt32(0), SysTools.sn(5), SysTools.sn(5));

				public static System.Drawing.ContentAlignment KBKey_TextAlign = System.Drawing.ContentAlignment.BottomRight;

				public static System.Drawing.Color kBKey_StdForeColor = Skin.LightestWhite;

				/// <summary>
				/// Fonts are held as object, so code that reads them must cast back to the type
				/// eFont.Font returns.
				/// </summary>
				public static object kBKey_StdFont = eFont.Font("Arial", SysTools.sn(15f), System.Drawing.FontStyle.Regular);

				public static object kBKey_StdFontBold = eFont.Font("Arial", SysTools.sn(17f), System.Drawing.FontStyle.Bold);

				public static System.Drawing.Color kBKey_StdFuncForeColor = Skin.Orange;

				public static object kBKey_StdFuncFont = eFont.Font("Arial", SysTools.sn(15f), System.Drawing.FontStyle.Regular);

				public static System.Drawing.Color kBKey_StdLockFuncForeColor = Skin.Orange;

				public static object kBKey_StdLockFuncFont = eFont.Font("Arial", SysTools.sn(15f), System.Drawing.FontStyle.Regular);

				/// <summary>
				/// A boxed Skin.Green stored as object; readers must unbox it as a Color.
				/// </summary>
				public static object KBKey_Highlight = Skin.Green;

				public static System.Drawing.Color RangeErrorColor = System.Drawing.Color.FromArgb(Convert.ToInt32(200), Convert.ToInt32(0), Convert.ToInt32(0));

				public static System.Drawing.Color RangeColor = System.Drawing.Color.FromArgb(Convert.ToInt32(20), Convert.ToInt32(20), Convert.ToInt32(20));

				public static System.Drawing.Color kBKey_DisabledColor = System.Drawing.Color.FromArgb(Convert.ToInt32(130), Convert.ToInt32(130), Convert.ToInt32(130));
			}

			//****************************************************************************
			//******          Task and Variable Editor          ****************************
			//****************************************************************************
			public class Editor
			{
				//****************************************************************************
				//******          List and vars editor          **********************
				//****************************************************************************
				public static System.Drawing.Color Background = System.Drawing.Color.Transparent;

				/// <summary>
				/// Colors shared by the task list and variable editors; ListEditor and VarsEditor
				/// below add editor-specific values.
				/// </summary>
				public static System.Drawing.Color TaskGroup = Skin.FeintGray;

				public static System.Drawing.Color TaskGroupLine = System.Drawing.Color.Transparent;

				public static System.Drawing.Color TaskButton = Skin.LightestWhite;

				public static System.Drawing.Color ForeColor = Skin.DarkestGray;

				public static System.Drawing.Color AuxForeColor = Skin.DarkestGray;

				public static System.Drawing.Color GroupSelected_Buttons = Skin.DarkestGray;

				public static System.Drawing.Color SelectedForeColor = Skin.LightestWhite;

				public static System.Drawing.Color SelectedAuxForeColor = Skin.LightWhite;

				public static System.Drawing.Color ButtonBorder = System.Drawing.Color.FromArgb(Convert.ToInt32(20), Convert.ToInt32(20), Convert.ToInt32(20));

				public static System.Drawing.Color TaskButHLColor = Skin.Green;

				public static System.Drawing.Color TaskButtonBackgroundColor = Skin.DarkestGray;

				//****************************************************************************
				//******          List editor          *******************************
				//****************************************************************************
				public class ListEditor
				{
					/// <summary>
					/// ListEditor.Panel, set from this field, is the fill Set_TaskListEditor
					/// applies.
					/// </summary>
					public static System.Drawing.Color SelectedTaskGroup = Skin.DarkGray;

					public static System.Drawing.Color SelectedWFTask = Skin.DarkestGray;

					/// <summary>
					/// Takes SelectedTaskGroup, declared above in the same class, so the order of
					/// these two fields must be kept.
					/// </summary>
					public static System.Drawing.Color Panel = SelectedTaskGroup;

					public static System.Drawing.Color Button = Skin.DarkestGray;

					public static System.Drawing.Color ButtonBorder = Skin.LightestWhite;

					public static System.Drawing.Color HLTask = Skin.Green;
				}

				//****************************************************************************
				//******          Var editor          *******************************
				//****************************************************************************
				public class VarsEditor
				{
					/// <summary>
					/// Reading Skin.Editor.TaskGroup here initializes Editor first if needed, then
					/// copies FeintGray.
					/// </summary>
					public static System.Drawing.Color SelectedTaskGroup = Skin.Editor.TaskGroup;

					public static System.Drawing.Color SelectedTask = Skin.DarkGray;

					/// <summary>
					/// Copies SelectedTask, declared just above. This is the fill
					/// Set_TaskVarsEditor applies.
					/// </summary>
					public static System.Drawing.Color Panel = SelectedTask;

					public static System.Drawing.Color Button = Skin.DarkestGray; //(60,60,60)

					public static System.Drawing.Color ButtonBorder = Skin.LightestWhite;

					public static System.Drawing.Color HLColor = System.Drawing.Color.RoyalBlue; //transparent mode hl

					public static System.Drawing.Color ForeColor = Skin.LightWhite;

					public static System.Drawing.Color AuxForeColor = Skin.LightestWhite;

					public static System.Drawing.Color HeaderForeColor = System.Drawing.Color.Yellow;

					public static System.Drawing.Color HeaderAuxForeColor = System.Drawing.Color.Yellow;

					public static System.Drawing.Color SelectedForeColor = Skin.DarkestGray;

					public static System.Drawing.Color SelectedAuxForeColor = Skin.LightBlack;

					/// <summary>
					/// Editor fonts are created once when VarsEditor is first used, with sizes
					/// passed through SysTools.sn, and are shared by every reader.
					/// </summary>
					public static System.Drawing.Font Font = eFont.Font("Arial Narrow", SysTools.sn(10), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font AuxFont = eFont.Font("Arial Narrow", SysTools.sn(10), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font SubFont = eFont.Font("Arial Narrow", SysTools.sn(9), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font SubAuxFont = eFont.Font("Arial Narrow", SysTools.sn(9), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font HeaderFont = eFont.Font("Calibri", SysTools.sn(12), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font HeaderAuxFont = eFont.Font("Calibri", SysTools.sn(12), System.Drawing.FontStyle.Regular);

					public static System.Drawing.Font HeaderAux2Font = eFont.Font("Arial Narrow", SysTools.sn(10), System.Drawing.FontStyle.Regular);
				}
			}

			//Default values used to draw SVG file overlay images
			public class DeckGraphics
			{
				/// <summary>
				/// Colors and a factor used when drawing the deck SVG overlays; the Offset value is
				/// a slightly darker neighbor of Deck_Monument.
				/// </summary>
				public static System.Drawing.Color Deck_Monument = System.Drawing.Color.FromArgb(Convert.ToInt32(50), Convert.ToInt32(50), Convert.ToInt32(51));

				public static System.Drawing.Color Deck_Monument_Offset = System.Drawing.Color.FromArgb(Convert.ToInt32(40), Convert.ToInt32(40), Convert.ToInt32(41));
				public static System.Drawing.Color Deck_WhiteSatin = System.Drawing.Color.FromArgb(Convert.ToInt32(241), Convert.ToInt32(241), Convert.ToInt32(234));

				public static System.Drawing.Color Deck_MatArea = System.Drawing.Color.FromArgb(Convert.ToInt32(100), Convert.ToInt32(100), Convert.ToInt32(102));

				public static System.Drawing.Color Deck_Stripe = System.Drawing.Color.FromArgb(Convert.ToInt32(0), Convert.ToInt32(181), Convert.ToInt32(226));

				public static System.Drawing.Color Deck_Target = System.Drawing.Color.GreenYellow;

				public static System.Drawing.Color ToolsHide = System.Drawing.Color.FromArgb(Convert.ToInt32(40), Convert.ToInt32(40), Convert.ToInt32(41));

				public static int UnusedAccDimFactor = 75;
			}

			public class ButAuthority
			{
				/// <summary>
				/// Line settings grouped for authority markers on buttons: width, length fraction,
				/// round caps at both ends, vertical offset and an OrangeRed color.
				/// </summary>
				public static int lineWidth = SysTools.sn(2);

				public static float lineLengthPercent = 0.1f;

				public static System.Drawing.Drawing2D.LineCap startCap = System.Drawing.Drawing2D.LineCap.Round;

				public static System.Drawing.Drawing2D.LineCap endCap = System.Drawing.Drawing2D.LineCap.Round;

				public static int Ypos = SysTools.sn(3);

				public static System.Drawing.Color lineColor = System.Drawing.Color.OrangeRed;
			}
		}
	}
}
