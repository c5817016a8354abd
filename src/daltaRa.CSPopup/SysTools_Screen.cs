/*
 * Static helpers for the popup screens: size scaling, string parsing, font fitting, timed waits
 * and building message panels. Sizes go through sn, sd or rds, which multiply by a shared factor:
 * AppGlobals.DISPLAY.scaleFactor, or the static DeckScaleFactor and RunDeckScaling fields, which
 * must be set before sd or rds give useful values. The font fitters measure text with GDI+ at
 * candidate sizes built by eFont.Font and keep a size that fits. WaitDisplay keeps one FrmDialog
 * in frmNotes between calls. CreateMessage sizes a panel to its message before adding
 * right-aligned buttons.
 */
using System;
using System.Resources;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data;
using daltaRa.Data;
using System.Linq.Expressions;
using daltaRa.Common;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace daltaRa.CSPopup
{
    #region Screen

    public static partial class SysTools
    {

        /// <summary>
        /// Window handles are passed as int, and the GW_ constants below are the wCmd values for
        /// GetWindow.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("User")]
        extern static int GetActiveWindow();

        [System.Runtime.InteropServices.DllImport("User")]
        extern static int GetWindow(int hWnd, int wCmd);

        [System.Runtime.InteropServices.DllImport("User")]
        extern static int SetActiveWindow(int hWnd);

        public const int GW_HWNDFIRST = 0;

        public const int GW_HWNDNEXT = 2;
        //Global
        public static int pnlStatus_H;

        /// <summary>
        /// Multiplier used by sd; as a static float it is 0 until assigned, so sd returns 0 before
        /// then.
        /// </summary>
        public static float DeckScaleFactor;

        /// <summary>
        /// Multiplier used by rds; also 0 until assigned.
        /// </summary>
        public static double RunDeckScaling;

        /// <summary>
        /// Shared wait dialog owned by WaitDisplay: it is created on the first show and set back to
        /// null when hidden, so the next show builds a new one.
        /// </summary>
        public static FrmDialog frmNotes = null;

     

        /// <summary>
        /// Upper-cases and trims the text, then accepts anything starting with YES, TRUE or 1. So
        /// "yes please" and "10" give true, while everything else, including "Y", gives false.
        /// </summary>
        public static bool ToBoolean(string value)
        {
            string s = value.ToUpper().Trim();
            if (s.ToUpper().StartsWith("YES")) return true;
            if (s.ToUpper().StartsWith("TRUE")) return true;
            if (s.ToUpper().StartsWith("1")) return true;
            return false;
        }

        /// <summary>
        /// Puts Txt, or the control's own text when Txt is empty, into ctrl and picks a font whose
        /// wrapped height is below ctrl.Height. It tries the given font, then a regular version of
        /// a bold font, then sizes 14 down to 6 scaled by sn. If none fits, the last font tried is
        /// kept. Empty text clears the control.
        /// </summary>
        public static void FitText(Control ctrl, string Txt = "", Font fnt = null)
        {

            if (fnt == null)
                fnt = ctrl.Font;

            if (string.IsNullOrEmpty(Txt))
                Txt = ctrl.Text;

            if (!string.IsNullOrEmpty(Txt))
            {
                ctrl.Text = Txt;

                if (GetTextHeight(Txt, ctrl, fnt) < ctrl.Height)
                {
                    ctrl.Font = fnt;
                    return;
                }

                if (fnt.Style == FontStyle.Bold)
                {
                    fnt = eFont.Font(fnt.FontFamily, fnt.Size, FontStyle.Regular);
                    if (GetTextHeight(Txt, ctrl, fnt) < ctrl.Height)
                    {
                        ctrl.Font = fnt;
                        return;
                    }
                }


                if (GetTextHeight(Txt, ctrl, fnt) > ctrl.Height)
                {
                    // Example with scale factor 1: if sizes 14 to 11 wrap taller than the control
                    // and 10 fits, the control gets size 10 and the method returns.
                    for (int x = 14; x >= 6; x--)
                    {
                        fnt = eFont.Font(fnt.FontFamily, sn(x), fnt.Style);
                        if (GetTextHeight(Txt, ctrl, fnt) < ctrl.Height)
                        {
                            ctrl.Font = fnt;
                            return;
                        }
                    }
                }

                ctrl.Font = fnt;
            }
            else
                ctrl.Text = "";
        }

        /// <summary>
        /// GetSplit and GetFontStyle compare text through this trimmed, upper-cased form.
        /// </summary>
        public static string Unify(string UniText)
        {
            return Strings.UCase(Strings.Trim(UniText));
        }

        /// <summary>
        /// Splits text on delimiter and returns the piece at index, where -1 selects the last
        /// piece. GetSplit(-1, "a|b|c") gives "c", and GetSplit(5, "a|b|c") gives an empty string.
        /// </summary>
        public static string GetSplit(int index, string text, string delimiter = "|", bool unified = false)
        {
            string[] aryInput = null;

            aryInput = Strings.Split(text, delimiter, -1, CompareMethod.Binary);

            if (index == -1)
                index = Information.UBound(aryInput, 1);

            if (index < aryInput.Length)
            {
                if (unified)
                    return Unify(aryInput[index]);
                else
                    return aryInput[index];
            }
            else
                return string.Empty;
        }

        /// <summary>
        /// Upper-cases the first character and lower-cases the rest, so "hELLO wORLD" becomes
        /// "Hello world". Strings.Mid positions start at 1.
        /// </summary>
        public static string NormalCase(string text)
        {
            var _rs = new StringBuilder();
            for (int x = 1, loopTo = Strings.Len(text); x <= loopTo; x++)
            {
                if (x == 1)
                    _rs.Append(Strings.UCase(Strings.Mid(text, x, 1)));
                else
                    _rs.Append(Strings.LCase(Strings.Mid(text, x, 1)));
            }

            return _rs.ToString();
        }

        /// <summary>
        /// Scales a design size by DeckScaleFactor and rounds it to int; 10 with a factor of 1.5
        /// gives 15.
        /// </summary>
        public static int sd(float no)
        {
            return Convert.ToInt32(no * DeckScaleFactor);
        }

        /// <summary>
        /// String input is read first with Conversion.Val, so "12px" reads as 12. With
        /// RunDeckScaling 1.5 the result is 18.
        /// </summary>
        public static int rds(object no)
        {
            if (no is string)
                no = Conversion.Val(no);

            return (int)Math.Round(RunDeckScaling * Conversions.ToInteger(no));
        }

        /// <summary>
        /// Converts the value to int, multiplies it by the display scale factor and rounds; with
        /// scaleFactor 1.25, sn(40) gives 50.
        /// </summary>
        public static int sn(object @int)
        {
            return (int)Math.Round((double)(Conversions.ToInteger(@int) * AppGlobals.DISPLAY.scaleFactor));
        }

        /// <summary>
        /// Maps the codes B, I, R, S and U (any case, spaces trimmed) to a FontStyle. Any other
        /// code, including empty, gives Regular.
        /// </summary>
        public static FontStyle GetFontStyle(string fs)
        {
            string _fs = Unify(fs) ?? "";
            if (_fs == "B")
                return FontStyle.Bold;
            else if (_fs == "I")
                return FontStyle.Italic;
            else if (_fs == "R")
                return FontStyle.Regular;
            else if (_fs == "S")
                return FontStyle.Strikeout;
            else if (_fs == "U")
                return FontStyle.Underline;
            else
                return FontStyle.Regular;
        }

        public enum AlphaNumeric
        {
            Alpha,
            Numeric
        }

        /// <summary>
        /// Finds the first position from which the rest of Text is numeric and splits there. For
        /// "Arial12" that is position 6, so Alpha returns "Arial" and Numeric returns sn(12). With
        /// no numeric tail, Alpha returns the whole text and Numeric returns 1, so the result is a
        /// string or an int depending on an.
        /// </summary>
        public static object GetSplitAlphaNumeric(string Text, AlphaNumeric an)
        {
            int _Cnt = 0;
            for (int x = 1, loopTo = Strings.Len(Text); x <= loopTo; x++)
            {
                if (Information.IsNumeric(Strings.Mid(Text, x)))
                {
                    _Cnt = x;
                    break;
                }
            }

            if (an == AlphaNumeric.Alpha)
            {
                if (_Cnt == 0)
                    return Text;
                else
                    return Strings.Mid(Text, 1, _Cnt - 1);
            }
            else if (an == AlphaNumeric.Numeric)
            {
                if (_Cnt != 0)
                    return sn(Conversions.ToSingle(Strings.Mid(Text, _Cnt)));
                else
                    return 1;
            }
            else
                return "";
        }

        /// <summary>
        /// Returns the comma-separated cell at the zero-based index, or an empty string when the
        /// text has fewer cells.
        /// </summary>
        public static string ReturnSplit(string Text, int index)
        {
            string _cell = null;
            string[] _cells = Strings.Split(Text, ",", -1, CompareMethod.Binary);

            if (Information.UBound(_cells, 1) >= index)
                _cell = _cells[index];
            else
                _cell = "";

            return _cell;
        }

        /// <summary>
        /// Measures the text wrapped to the control's width, so the height grows with the number of
        /// wrapped lines, and rounds it to whole pixels.
        /// </summary>
        public static int GetTextHeight(string text, Control c, Font f)
        {
            SizeF s = default;
            s = c.CreateGraphics().MeasureString(text, f, c.Width);

            return (int)Math.Round((double)s.Height);

        }

        /// <summary>
        /// Scans font sizes from startsize toward endsize for txt within t_width by t_height. By
        /// default the width is the control width minus the horizontal margins, and the height is
        /// 10000, which in effect sets no height limit. Sizes are measured on a hidden Label's
        /// Graphics using the control's font family and style.
        /// </summary>
        public static int FontSize_ToFit(Control myObj, Padding txtMargin, string txt, int startsize = 4, int endsize = 30, int t_width = -1, int t_height = -1)
        {
            Graphics objGraphics = default;
            SizeF objSize = default;
            Label c = new Label();
            try
            {
                if (t_width == -1)
                    t_width = myObj.Width - txtMargin.Left - txtMargin.Right;
                if (t_height == -1)
                    t_height = 10000;
                c.Width = t_width;
                c.Height = t_height;
                c.Font = myObj.Font;
                objGraphics = c.CreateGraphics();

                Font objFont = c.Font;
                int _fio = startsize;
                // The growing scan keeps the last size that fits and stops at the first that
                // overflows: if sizes 4 to 18 fit and 19 is too wide, it returns 18. If even
                // startsize overflows, startsize is still returned.
                if (startsize < endsize)
                {
                    for (int x = startsize, loopTo = endsize; x <= loopTo; x++)
                    {
                        objFont = eFont.Font(objFont.FontFamily, x, objFont.Style);

                        objSize = objGraphics.MeasureString(txt, objFont, AppGlobals.DISPLAY.frmPageWidth);

                        if (objSize.Width > t_width | objSize.Height > t_height)
                            break;
                        
                        _fio = x;
                    }
                }
                else{
                    // The shrinking scan returns the first size that fits; if none fits, startsize
                    // is returned unchanged.
                    for (int x = startsize, loopTo1 = endsize; x >= loopTo1; x+= -1)
                    {
                        objFont = eFont.Font(objFont.FontFamily, x, objFont.Style);

                        objSize = objGraphics.MeasureString(txt, objFont, AppGlobals.DISPLAY.frmPageWidth);

                        if (objSize.Width <= t_width & objSize.Height <= t_height)
                        {
                            _fio = x;
                            break;
                        }
                    }
                }
                return _fio;
            }
            catch
            {
                // Any failure plays the exception sound and falls through to a scaled default of
                // sn(10).
                Sound.Exception();
            }
            return sn(10);
        }

        /// <summary>
        /// Panel variant: myObj is cast to pnl_SimplePanel and only width is checked. The usable
        /// width is the panel width minus AuxTextMargin when auxtext is set, otherwise minus
        /// TextMargin. Empty text, whether passed in or read from the panel, returns an unscaled
        /// 10.
        /// </summary>
        public static int FontSize_ToFit_Auto(object myObj,string txt = "", int startsize = 4, int endsize = 40, bool auxtext = false)
        {

            Graphics objGraphics = default;
            SizeF objSize = default;
            Label c = new Label();

            if (string.IsNullOrEmpty(txt))
                txt = Conversions.ToString(((pnl_SimplePanel)myObj).Text);

            if (string.IsNullOrEmpty(txt))
                return 10;

            int t_width;
            int Top_v = 0;

            try
            {
                // Share of the panel height given to aux text, as AuxSpacePercent percent; a
                // height of 200 at 25 percent gives 50. If the conversion fails, Top_v stays 0.
                Top_v = Conversions.ToInteger(((pnl_SimplePanel)myObj).Height * (Conversions.ToDouble(((pnl_SimplePanel)myObj).AuxSpacePercent) / 100));
            }
            catch
            {
            }

            try
            {
                if (auxtext)
                {
                    int t_Height = Conversions.ToInteger(Top_v - ((pnl_SimplePanel)myObj).Top - ((pnl_SimplePanel)myObj).Bottom);
                    t_width = Conversions.ToInteger(((pnl_SimplePanel)myObj).Width - ((pnl_SimplePanel)myObj).AuxTextMargin.Left - ((pnl_SimplePanel)myObj).AuxTextMargin.Right);
                    c.Font = ((pnl_SimplePanel)myObj).Font;
                }
                else
                {
                    int t_Height = Conversions.ToInteger(((pnl_SimplePanel)myObj).Height - Top_v - ((pnl_SimplePanel)myObj).TextMargin.Top - ((pnl_SimplePanel)myObj).TextMargin.Bottom);
                    t_width = Conversions.ToInteger(((pnl_SimplePanel)myObj).Width - ((pnl_SimplePanel)myObj).TextMargin.Left - ((pnl_SimplePanel)myObj).TextMargin.Right);
                    c.Font = ((pnl_SimplePanel)myObj).Font;
                }

                objGraphics = c.CreateGraphics();

                Font objFont = c.Font;
                int _fio = startsize;

                // multi line
                var _rs = txt.Split(Conversions.ToChar(Environment.NewLine));
                int _maxWidth = 0, _maxIndex = -1;

                // Each line is measured once at the starting font to find the widest one, and the
                // size scans below measure only that line.
                for (int x = 0, loopTo = _rs.Count() - 1; x <= loopTo; x++)
                {
                    objSize = objGraphics.MeasureString(Conversions.ToString(_rs[x]), objFont, AppGlobals.DISPLAY.frmPageWidth);
                    if (objSize.Width > _maxWidth)
                    {
                        _maxWidth = (int)Math.Round(objSize.Width);
                        _maxIndex = x;
                    }
                }

                // Same scan rules as FontSize_ToFit: the growing scan keeps the last size within
                // t_width, and the shrinking scan takes the first size that fits.
                if (startsize < endsize)
                {
                    for (int x = startsize, loopTo1 = endsize; x <= loopTo1; x++)
                    {
                        objFont = eFont.Font(objFont.FontFamily, x, objFont.Style);
                        objSize = objGraphics.MeasureString(Conversions.ToString(_rs[_maxIndex]), objFont, AppGlobals.DISPLAY.frmPageWidth);

                        if (objSize.Width > t_width)
                            break;

                        _fio = x;
                    }
                }
                else{
                    for (int x = startsize, loopTo2 = endsize; x >= loopTo2; x+= -1)
                    {
                        objFont = eFont.Font(objFont.FontFamily, x, objFont.Style);
                        objSize = objGraphics.MeasureString(Conversions.ToString(_rs[_maxIndex]), objFont, AppGlobals.DISPLAY.frmPageWidth);

                        if (objSize.Width <= t_width)
                        {
                            _fio = x;
                            break;
                        }
                    }
                }
                return _fio;
            }
            catch
            {
                Sound.Exception();
            }
            return sn(10);
        }

        /// <summary>
        /// Uses the page width as the layout limit, so text up to that width is measured on one
        /// line; f defaults to the control's font.
        /// </summary>
        public static int GetTextWidth(string text, Control c, Font f = null)
        {
            SizeF s = default;
            if (f == null)
                f = c.Font;
            s = c.CreateGraphics().MeasureString(text, f, AppGlobals.DISPLAY.frmPageWidth);
            return (int)Math.Round((double)s.Width);
        }


        /// <summary>
        /// When STATUS is true, shows or refreshes the shared wait dialog with the given texts;
        /// when false, hides it and clears frmNotes. A pos or size equal to its default, including
        /// an explicit (0,0), becomes -1 in both parts before being passed to ShowWaitMessage.
        /// Update repaints the dialog immediately.
        /// </summary>
        public static void WaitDisplay(Form Owner, bool STATUS, string Txt = "", string AuxTxt = "", Point pos = default, Size size = default, Font myfont = null, int disptime = -1)
        {
            if (STATUS)
            {
                if (pos == default)
                {
                    pos.X = -1;
                    pos.Y = -1;
                }
                if (size == default)
                {
                    size.Width = -1;
                    size.Height = -1;
                }
                // The dialog is created, made topmost and shown only once, then reused by later
                // calls until it is hidden.
                if (frmNotes == null)
                {
                    frmNotes = new FrmDialog();
                    frmNotes.TopMost = true;
                    frmNotes.Show();
                }
                frmNotes.ShowWaitMessage(Owner, Txt, AuxTxt, ContentAlignment.MiddleCenter, pos.X, pos.Y, size.Width, size.Height, myfont, disptime);

                frmNotes.Update();
            }
            else
            {
                if (frmNotes != null)
                {
                    frmNotes.Hide();
                    frmNotes = null;
                }
            }

        }

        /// <summary>
        /// Blocks the calling thread in 100 ms sleeps: 2 seconds gives 20 sleeps, and zero or
        /// negative input returns at once.
        /// </summary>
        public static void SystemPause(int seconds)
        {
            for (int x = seconds * 1000; x > 0; x += -100)
                System.Threading.Thread.Sleep(100);
        }

        // w’ Pause in seconds
        public static void Pause2(int MySeconds)
        {
            // Busy-waits MySeconds using DateAndTime.Timer, the number of seconds since midnight.
            // HaltTime is the seconds left before midnight, and a longer pause ends at MySeconds
            // minus HaltTime on the next day. Example: Timer 86390 and MySeconds 20 give HaltTime
            // 10 and an end time of 10, so the loop waits through midnight and then until Timer
            // reaches 10.
            bool First;
         
            // Get the Current time in seconds
            // Note: 86400 is the number of seconds in one day.
            double HaltTime = 86400d - DateAndTime.Timer;
            double SpinTime = DateAndTime.Timer;
                    double myspintime; // r' Establish the Starting Time.
                    if ((Convert.ToInt32(MySeconds) > HaltTime))  // u’ Figure out if pause goes past midnight Or Not. 
                    {         // u’ indicate that it is not 12 o'clock yet 
                        First = false;          // r' Calculate the Ending Time to go past midnight.
                        myspintime = Conversions.ToInteger(MySeconds) - HaltTime;
                    }
                    else   // u’ otherwised
                    {        // r' Calculate the Ending Time to not go past Midnight.
                        myspintime = SpinTime + Conversions.ToInteger(MySeconds);
                        First = true;      // u’ indicate that it is not 12 o'clock yet 
                    }            
                    do
                    {
                        // Timer dropping below the start time means midnight has passed, and only
                        // then can the end-time test finish the loop.
                        if ((!First) && (DateAndTime.Timer < SpinTime))        // r' Check for past midnight.          
                            First = true;          // u’ Indicate that midnight has past 
                    }
                    while (!((First) && (DateAndTime.Timer >= myspintime)));       // r' plus the Ending Time. 
    }

        /// <summary>
        /// Spins without sleeping until the whole seconds between the start and now reach sec.
        /// </summary>
        public static void pause_Sec(int sec)
        {
            DateTime x = DateTime.Now;
            do
            {
            }
            while (DateAndTime.DateDiff(DateInterval.Second, x, DateTime.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < sec);
        }


        /// <summary>
        /// Removes every space character, so "a b c" becomes "abc".
        /// </summary>
        public static string trimWhiteSpaces(string input)
        {
            var _rs = input;
            _rs = Strings.Replace(Strings.Replace(_rs, " ", "", 1, -1, CompareMethod.Binary), @"\t", "", 1, -1, CompareMethod.Binary);
            return _rs;
        }

        /// <summary>
        /// Returns false as soon as any character from Path.GetInvalidFileNameChars appears in
        /// FileName.
        /// </summary>
        public static bool IsValidFileName(string FileName)
        {
            // Checks the invalid file-name characters.
            foreach (char c in Path.GetInvalidFileNameChars())
                if (FileName.IndexOf(c) >= 0)
                    return false;
            return true;
        }

        // 08/03/2017
        public static bool IsEmpty(object[] TheObj)
        {
            // A null array, a zero-length array and an array holding only nulls all count as
            // empty; the first non-null element gives false.
            if (TheObj == null)
                return true;

            for (int x = 0, loopTo = TheObj.Length - 1; x <= loopTo; x++)
            {
                if (TheObj[x] != null)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Same rule for any sequence. ElementAtOrDefault may walk the sequence from the start for
        /// each index when it is not a list.
        /// </summary>
        public static bool IsEmptyList(IEnumerable<object> TheObj)
        {
            if (TheObj == null)
                return true;

            for (int x = 0, loopTo = TheObj.Count() - 1; x <= loopTo; x++)
            {
                if (TheObj.ElementAtOrDefault(x) != null)
                    return false;
            }

            return true;
        }


        // w’Create the msg panel for displaying the popup message and buttons.
        public static void CreateMessage(ref pnl_SimplePanel mypanel, string Msg, string Keys, ref but_SimpleButton[] but)
        {
            // Skins the panel, sizes it for Msg and the buttons named in Keys (split on |), then
            // adds one button per non-empty key into but, resizing the caller's array. Width is
            // the message width plus sn(40), or max(sn(400), keys × sn(120)) when that is larger.
            // It never drops below the width on entry and is capped near the page width. Example
            // at scale 1: a 300 pixel message with two keys gives 340.
            Skin_1.Set_Dialog_New(mypanel);

            string[] myname;
            int _keycnt = 0;

            if (!string.IsNullOrEmpty(Keys))
            {
                myname = Strings.Split(Keys, "|", -1, CompareMethod.Binary);
                _keycnt = Information.UBound(myname, 1) + 1;
            }

            int myWidth = mypanel.Width;
            SizeF objSize;
            objSize = mypanel.CreateGraphics().MeasureString(Msg, mypanel.Font);

            // 01/15/2017
            if (objSize.Width + sn(40) > _keycnt * sn(120))
                mypanel.Width = (int)Math.Round(objSize.Width + sn(40));
            else
                mypanel.Width = Math.Max(sn(400), _keycnt * sn(120));

            if (mypanel.Width < myWidth)
                mypanel.Width = myWidth;

            if (mypanel.Width > AppGlobals.DISPLAY.frmPageWidth)
                mypanel.Width = AppGlobals.DISPLAY.frmPageWidth - sn(40);

            // Height is the wrapped message height at the final width plus sn(80), which leaves
            // room for the button row placed sn(15) above the bottom edge.
            int myhgt = GetTextHeight(Msg, mypanel, mypanel.Font);
            mypanel.Height = myhgt + sn(80);

            mypanel.Text = Msg;

            if (_keycnt > 0)
            {
                int btncnt = -1;

                // 09/13/2016
                myname = Strings.Split(Keys, "|", -1, CompareMethod.Binary);
                // Keys are walked from last to first, so the last key becomes but[0] at the right
                // edge and each earlier key sits sn(10) left of the previous button. Tag holds the
                // array index, so for "Yes|No" the No button has Tag 0 and Yes has Tag 1. Empty
                // segments are skipped and take no index.
                for (int x = Information.UBound(myname, 1); x >= 0; x += -1)
                {
                    if (!string.IsNullOrEmpty(myname[x]))
                    {
                        btncnt += 1;
                        Array.Resize(ref but, btncnt + 1);
                        but[btncnt] = new but_SimpleButton();

                        Skin_1.Set_FunctionButton_New(but[btncnt],-1);
                        var _my = but[btncnt];
                        _my.Parent = mypanel;
                        _my.Tag = btncnt;
                        _my.Width = sn(100);
                        // Buttons start sn(100) wide and grow to the caption width plus sn(20)
                        // when the caption is wider.
                        if (GetTextWidth(myname[x], but[btncnt], _my.Font) > _my.Width)
                            _my.Width = GetTextWidth(myname[x], but[btncnt], _my.Font) + sn(20);
                        _my.Height = sn(30);
                        _my.CanLock = false;

                        if (btncnt == 0)
                            _my.Left = mypanel.Width - _my.Width - sn(20);
                        else
                            _my.Left = but[btncnt - 1].Left - _my.Width - sn(10);

                        _my.Top = mypanel.Height - _my.Height - sn(15);

                        but[btncnt].Text = myname[x];
                    }
                }
            }
        }

        #endregion
    }
}
