/*
 * Draws a custom WinForms button as a circle (Round) or a rounded rectangle (Normal), with an edge
 * ring, a solid, linear or path gradient fill, an optional image, a main caption and a secondary
 * caption. It turns mouse input into its own ButCLick, ButMouseDown, ButMouseUp and ButDoubleCLick
 * events. OnPaint recomputes every layout rectangle on each paint from MouseDrawState and the
 * highlight flag, so the mouse handlers give visual feedback by changing that state and then
 * invalidating. Three WinForms timers share this state: Timer1 clears the highlight after a
 * release, Timer repeats ButCLick while the button is held, and Timer2 flashes a help-mode button.
 * Presses are ignored while Locked, or while the session user is locked when CanLock is set.
 */
using System;
using System.ComponentModel;
using System.Drawing;

#pragma warning disable 108
namespace daltaRa.CSPopup
{
	[System.Serializable]
	public class but_IndentedRound : System.Windows.Forms.Control, ICloneable, Interfaces_CS.iKBText
	{
		public event ButCLickEventHandler ButCLick;

		public delegate void ButCLickEventHandler(but_IndentedRound sender, System.Windows.Forms.MouseEventArgs e);

		public event ButMouseDownEventHandler ButMouseDown;

		public delegate void ButMouseDownEventHandler(but_IndentedRound sender, System.Windows.Forms.MouseEventArgs e);

		public event ButMouseUpEventHandler ButMouseUp;

		public delegate void ButMouseUpEventHandler(but_IndentedRound sender, System.Windows.Forms.MouseEventArgs e);

		public event ButDoubleCLickEventHandler ButDoubleCLick;

		public delegate void ButDoubleCLickEventHandler(but_IndentedRound sender, System.Windows.Forms.MouseEventArgs e);

		/// <summary>
		/// Vertical shift of the caption in pixels: SetImageAndText sets it to 1 while
		/// MouseDrawState is Down and to 0 otherwise, so the text appears to sink when pressed.
		/// </summary>
		private int PressedOffset;

		public enum eFillType
		{
			Solid,
			GradientLinear,
			GradientPath
		}

		public enum eMouseDrawState
		{
			None,
			Down,
			Up,
			Selected,
			UnSelected,
			Help
		}

		public enum eStyle
		{
			Round,
			Normal
		}

		/// <summary>
		/// Down makes the fill use the click blend and shifts the text. Setting HLState or
		/// HL_EdgeState resets this to None.
		/// </summary>
		private eMouseDrawState MouseDrawState = eMouseDrawState.Up;

		/// <summary>
		/// Extra height added below a square Round button, together with AuxTextHeight, when an aux
		/// caption must fit under the circle.
		/// </summary>
		public int TextSpaceUnderButton = SysTools.sn(2);

		private System.Drawing.PointF Imagept;
		private System.Drawing.RectangleF ButtonArea;
		private System.Drawing.RectangleF ButtonArea_Outer;
		private System.Drawing.RectangleF ButtonArea_Inner;
		private System.Drawing.RectangleF ImageArea;
		private System.Drawing.RectangleF TextArea;
		private System.Drawing.RectangleF TextArea2;
		/// <summary>
		/// Height of the aux caption. OnPaint measures it only in Round style; otherwise it keeps
		/// whatever value was assigned (0 by default).
		/// </summary>
		public int AuxTextHeight;
		private System.Drawing.Size ImageSizeUse;
		private System.Drawing.Color[] _ClickColorBlend;
		private DaltaraControlClass _DisabledBlend;
		private System.Drawing.Color _DisabledSolid;
		/// <summary>
		/// Fill type actually used by OnPaint. The FillType setter copies into it, and painting
		/// forces Solid while disabled and restores FillType while enabled and authorised.
		/// </summary>
		private eFillType DefaultFillType;
		/// <summary>
		/// Start of the help-button flash. Timer2_Tick stops flashing 10 seconds after this moment.
		/// </summary>
		private System.DateTime StartTime;
		public bool DoublePressed;
		public bool AsHelpButton;
		/// <summary>
		/// ForeColor restored when Flashrate is set to 0.
		/// </summary>
		public System.Drawing.Color StandBy_ForeColor;
		/// <summary>
		/// ForeColor saved on a help-button click and restored on every other Timer2 tick while
		/// flashing.
		/// </summary>
		private System.Drawing.Color default_fore_color;
		/// <summary>
		/// Win32 mouse message ids. Button_MouseDoubleClick forwards WM_LBUTTONDBLCLK to the parent
		/// through the ANSI SendMessage import below.
		/// </summary>
		private const int WM_LBUTTONDBLCLK = 515;
		private const int WM_LBUTTONDOWN = 513;
		private const int WM_LBUTTONUP = 514;
		private const int WM_MBUTTONDBLCLK = 521;
		private const int WM_MBUTTONDOWN = 519;
		private const int WM_MBUTTONUP = 520;
		private const int WM_MOUSEMOVE = 512;
		private const int WM_RBUTTONDBLCLK = 518;
		private const int WM_RBUTTONDOWN = 516;
		private const int WM_RBUTTONUP = 517;
		[System.Runtime.InteropServices.DllImport("user32", EntryPoint = "SendMessageA")]
		private static extern System.IntPtr SendMessage(System.IntPtr hwnd, int wMsg, System.IntPtr wParam, System.IntPtr lParam);
		private System.Windows.Forms.Timer _Timer1;

		/// <summary>
		/// Each timer property unhooks Tick from the old timer and hooks it onto the new one, so
		/// replacing a timer keeps exactly one handler attached. InitializeComponent writes the
		/// backing fields directly and attaches the handlers itself. Synchronized locks the
		/// instance during each accessor.
		/// </summary>
		internal virtual System.Windows.Forms.Timer Timer1
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _Timer1;
			}

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				if (_Timer1 != null)
				{
					_Timer1.Tick -= Timer1_Tick;
				}
				_Timer1 = value;
				if (_Timer1 != null)
				{
					_Timer1.Tick += Timer1_Tick;
				}
			}
		}

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Timer _Timer;

		/// <summary>
		/// Auto-repeat timer: started by Button_MouseDown when AutoScroll is on, shortened on every
		/// tick by Timer_Tick.
		/// </summary>
		internal virtual System.Windows.Forms.Timer Timer
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _Timer;
			}

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				if (_Timer != null)
				{
					_Timer.Tick -= Timer_Tick;
				}
				_Timer = value;
				if (_Timer != null)
				{
					_Timer.Tick += Timer_Tick;
				}
			}
		}

		private System.Windows.Forms.Timer _Timer2;

		/// <summary>
		/// Flash timer for help buttons. Its interval is set by the Flashrate setter.
		/// </summary>
		internal virtual System.Windows.Forms.Timer Timer2
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _Timer2;
			}

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				if (_Timer2 != null)
				{
					_Timer2.Tick -= Timer2_Tick;
				}
				_Timer2 = value;
				if (_Timer2 != null)
				{
					_Timer2.Tick += Timer2_Tick;
				}
			}
		}

		/// <summary>
		/// Shallow copy. Reference-type members are shared between the original and the clone, not
		/// duplicated.
		/// </summary>
		public object Clone()
		{
			return this.MemberwiseClone();
		}
		public bool ButPressed;

		private eStyle _Style;
		public eStyle Style
		{
			get
			{
				return _Style;
			}
			set
			{
				_Style = value;
			}
		}

		private CornersProperty _Corners = new CornersProperty(6);
		[System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content), Description("Get or Set the radus of the Corners")]
		public CornersProperty Corners
		{
			get
			{
				return _Corners;
			}
			set
			{
				_Corners = value;
				Invalidate();
			}
		}

		private bool _HLState;
		/// <summary>
		/// Setting the highlight also resets MouseDrawState to None, which removes the pressed text
		/// offset on the next paint. The mouse handlers write _HLState directly when they need to
		/// keep MouseDrawState.
		/// </summary>
		public bool HLState
		{
			get
			{
				return _HLState;
			}
			set
			{
				_HLState = value;
				MouseDrawState = eMouseDrawState.None;
				Invalidate();
			}
		}

		private bool _HL_EdgeState;
		/// <summary>
		/// When true, OnPaint fills the outer edge ring with HL_EdgeColorBlend instead of the blend
		/// derived from SurroundColor.
		/// </summary>
		public bool HL_EdgeState
		{
			get
			{
				return _HL_EdgeState;
			}
			set
			{
				_HL_EdgeState = value;
				MouseDrawState = eMouseDrawState.None;
				Invalidate();
			}
		}

		private DaltaraControlClass _HL_EdgeColorBlend = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.DarkOrange, System.Drawing.Color.Orange, System.Drawing.Color.Gold}, new float[] {0f, 0.5f, 1f});
		public DaltaraControlClass HL_EdgeColorBlend
		{
			get
			{
				return _HL_EdgeColorBlend;
			}
			set
			{
				_HL_EdgeColorBlend = value;
			}
		}

		private float _Flashrate;
		/// <summary>
		/// Flash period in seconds: 0.5 gives Timer2.Interval = 500 ms. Zero stops the timer,
		/// clears the edge highlight and restores ColorFillSolid and StandBy_ForeColor. Any other
		/// value turns the highlight on (except for help buttons) and starts Timer2. Negative or
		/// very small values reach the Interval setter unchanged.
		/// </summary>
		public float Flashrate
		{
			get
			{
				return _Flashrate;
			}
			set
			{
				_Flashrate = value;

				if (_Flashrate == 0)
				{
					Timer2.Enabled = false;
					if (AsHelpButton == false)
					{
						HLState = false;
					}
					HL_EdgeState = false;
					// Reassigning the same fill colour runs its setter, which recomputes the
					// disabled solid colour and invalidates.
					ColorFillSolid = _ColorFillSolid;
	                ForeColor = StandBy_ForeColor;
	                Invalidate();
				}
				else
				{
					if (AsHelpButton == false)
					{
						HLState = true;
					}
					Timer2.Enabled = true;
					Timer2.Interval = (int)Math.Round((double)(_Flashrate * 1000));
				}
			}
		}

		private bool _Locked;
		/// <summary>
		/// OnPaint overwrites the backing field from the authority check for AuthTask on every
		/// enabled paint, so a value set here lasts only until the next paint of an enabled button.
		/// </summary>
		public bool Locked
		{
			get
			{
				return _Locked;
			}
			set
			{
				_Locked = value;
				Invalidate();
			}
		}

		private Common.EnumPermission _AuthTask;
		public Common.EnumPermission AuthTask
		{
			get
			{
				return _AuthTask;
			}
			set
			{
				_AuthTask = value;
				Invalidate();
			}
		}

		private bool _autoScroll;
		public bool AutoScroll
		{
			get
			{
				return _autoScroll;
			}
			set
			{
				_autoScroll = value;
				Invalidate();
			}
		}

		private int _ScrollPause = 300;
		public int ScrollPause
		{
			get
			{
				return _ScrollPause;
			}
			set
			{
				_ScrollPause = value;
			}
		}

		private int _ScrollAccelRate = 30;
		public int ScrollAccelRate
		{
			get
			{
				return _ScrollAccelRate;
			}
			set
			{
				_ScrollAccelRate = value;
			}
		}

		private object[] _ExtraTag = new object[11];
		/// <summary>
		/// Eleven slots, indexes 0 to 10. Indexes above 10 return null, but a negative index is not
		/// filtered and reaches the array indexer, which throws IndexOutOfRangeException.
		/// </summary>
		public object get_ExtraTag(int index = 0)
		{
			if (index <= 10)
			{
				return _ExtraTag[index];
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Writes above index 10 are silently dropped. Negative indexes throw, as in get_ExtraTag.
		/// </summary>
		public void set_ExtraTag(int index = 0, object value = null)
		{
			if (index <= 10)
			{
				_ExtraTag[index] = value;
			}
		}

		private int _BorderWidth = SysTools.sn(1);
		/// <summary>
		/// Any value above 0 makes OnPaint compute an outer area and paint the edge ring. The inner
		/// outline pen stays 1 pixel wide regardless of this value.
		/// </summary>
		public int BorderWidth
		{
			get
			{
				return _BorderWidth;
			}
			set
			{
				_BorderWidth = value;
				Invalidate();
			}
		}

		private DaltaraControlClass _BorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.FromArgb(128, 129, 132), System.Drawing.Color.FromArgb(128, 129, 132)}, new float[] {0f, 1f});
		public DaltaraControlClass BorderFillBlend
		{
			get
			{
				return _BorderFillBlend;
			}
			set
			{
				_BorderFillBlend = value;
				// Recomputes the dimmed blends from the current ColorFillBlend so that the
				// disabled look follows the fill colours.
				UpdateDimBlends();
				Invalidate();
			}
		}

		private int _EdgeWidth = SysTools.sn(3);
		/// <summary>
		/// Inset of the inner area from the outer area on every side, applied in OnPaint before
		/// Padding.
		/// </summary>
		public int EdgeWidth
		{
			get
			{
				return _EdgeWidth;
			}
			set
			{
				_EdgeWidth = value;
				Invalidate();
			}
		}

		private DaltaraControlClass _EdgeFillBlend = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.FromArgb(141, 141, 141), System.Drawing.Color.FromArgb(241, 241, 241), System.Drawing.Color.FromArgb(241, 241, 241)}, new float[] {0f, 0.5f, 1f});
		public DaltaraControlClass EdgeFillBlend
		{
			get
			{
				return _EdgeFillBlend;
			}
			set
			{
				_EdgeFillBlend = value;
				Invalidate();
			}
		}

		private System.Drawing.Color _SurroundColor = System.Drawing.Color.White;
		/// <summary>
		/// Base colour of the edge ring. SetEdgeBlend darkens it on each paint into a three-stop
		/// gradient.
		/// </summary>
		public System.Drawing.Color SurroundColor
		{
			get
			{
				return _SurroundColor;
			}
			set
			{
				_SurroundColor = value;
				Invalidate();
			}
		}

		private eFillType _FillType = eFillType.GradientLinear;
		public eFillType FillType
		{
			get
			{
				return _FillType;
			}
			set
			{
				_FillType = value;

				// Keeps the painted fill type in step with the requested one until the next
				// disabled paint forces Solid.
				DefaultFillType = _FillType;

				Invalidate();
			}
		}

		private System.Drawing.Drawing2D.LinearGradientMode _FillTypeLinear = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
		public System.Drawing.Drawing2D.LinearGradientMode FillTypeLinear
		{
			get
			{
				return _FillTypeLinear;
			}
			set
			{
				_FillTypeLinear = value;
				Invalidate();
			}
		}

		private System.Drawing.Color _ColorFillSolid = System.Drawing.SystemColors.Control;
		public System.Drawing.Color ColorFillSolid
		{
			get
			{
				return _ColorFillSolid;
			}
			set
			{
				_ColorFillSolid = value;
				// Keeps _DisabledSolid in step with the new colour.
				UpdateDimColors();
				Invalidate();
			}
		}

		private DaltaraControlClass _ColorFillBlend = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.FromArgb(255, 255, 255), System.Drawing.Color.FromArgb(180, 183, 185)}, new float[] {0f, 1f});
		public DaltaraControlClass ColorFillBlend
		{
			get
			{
				return _ColorFillBlend;
			}
			set
			{
				_ColorFillBlend = value;
				// Refreshes _DisabledBlend, which GetFillBlend returns while the button is
				// disabled.
				UpdateDimBlends();
				Invalidate();
			}
		}

		private DaltaraControlClass _HLColorCLick = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.Black, System.Drawing.Color.DarkBlue, System.Drawing.Color.RoyalBlue}, new float[] {0f, 0.5f, 1f});
		/// <summary>
		/// Gradient used instead of ColorFillBlend while the button is pressed or highlighted.
		/// Assigning it does not repaint.
		/// </summary>
		public DaltaraControlClass HLColorClick
		{
			get
			{
				return _HLColorCLick;
			}
			set
			{
				_HLColorCLick = value;
			}
		}

		private System.Drawing.Color _HLColorCLickSolid = System.Drawing.SystemColors.Control;
		/// <summary>
		/// Solid colour used instead of ColorFillSolid while pressed or highlighted.
		/// </summary>
		public System.Drawing.Color HLColorClickSolid
		{
			get
			{
				return _HLColorCLickSolid;
			}
			set
			{
				_HLColorCLickSolid = value;
			}
		}

		private string _Text = "";
		/// <summary>
		/// Overrides the base Text with a private field, so Text changes repaint through Invalidate
		/// rather than through the base control's own handling.
		/// </summary>
		public override string Text
		{
			get
			{
				return _Text;
			}
			set
			{
				_Text = value;
				Invalidate();
			}
		}

		private System.Drawing.Color _HighlightForecolor = System.Drawing.Color.White;
		public System.Drawing.Color HighlightForeColor
		{
			get
			{
				return _HighlightForecolor;
			}
			set
			{
				_HighlightForecolor = value;
				Invalidate();
			}
		}

		private string _AuxText = "";
		/// <summary>
		/// Secondary caption drawn with AuxFont in TextArea2. In Round style a non-empty value can
		/// make OnPaint enlarge a square control.
		/// </summary>
		public string AuxText
		{
			get
			{
				return _AuxText;
			}
			set
			{
				_AuxText = value;
				Invalidate();
			}
		}

		private System.Drawing.Font _AuxFont = eFont.Font("Arial Narrow", SysTools.sn(8), System.Drawing.FontStyle.Regular);
		public System.Drawing.Font AuxFont
		{
			get
			{
				return _AuxFont;
			}
			set
			{
				_AuxFont = value;
				Invalidate();
			}
		}

		private System.Drawing.Color _AuxForeColor = System.Drawing.Color.DarkGray;
		public System.Drawing.Color AuxForeColor
		{
			get
			{
				return _AuxForeColor;
			}
			set
			{
				_AuxForeColor = value;
				Invalidate();
			}
		}

		private System.Drawing.Color _DisabledAuxTextCol = System.Drawing.Color.Gray;
		public System.Drawing.Color DisabledAuxTextCol
		{
			get
			{
				return _DisabledAuxTextCol;
			}
			set
			{
				_DisabledAuxTextCol = value;
				Invalidate();
			}
		}

		private System.Drawing.ContentAlignment _AuxTextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		public System.Drawing.ContentAlignment AuxTextAlign
		{
			get
			{
				return _AuxTextAlign;
			}
			set
			{
				_AuxTextAlign = value;
				Invalidate();
			}
		}

		private System.Windows.Forms.Padding _AuxTextMargin = new System.Windows.Forms.Padding(2);
		public System.Windows.Forms.Padding AuxTextMargin
		{
			get
			{
				return _AuxTextMargin;
			}
			set
			{
				_AuxTextMargin = value;
				Invalidate();
			}
		}

		private System.Drawing.Text.TextRenderingHint _TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
		public System.Drawing.Text.TextRenderingHint TextSmoothingMode
		{
			get
			{
				return _TextSmoothingMode;
			}
			set
			{
				_TextSmoothingMode = value;
				Invalidate();
			}
		}

		private System.Drawing.ContentAlignment _TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		public System.Drawing.ContentAlignment TextAlign
		{
			get
			{
				return _TextAlign;
			}
			set
			{
				_TextAlign = value;
				Invalidate();
			}
		}

		private System.Windows.Forms.Padding _TextMargin = new System.Windows.Forms.Padding(2);
		public System.Windows.Forms.Padding TextMargin
		{
			get
			{
				return _TextMargin;
			}
			set
			{
				_TextMargin = value;
				Invalidate();
			}
		}

		private string _HelpIndex;
		public string HelpIndex
		{
			get
			{
				return _HelpIndex;
			}
			set
			{
				_HelpIndex = value;
			}
		}

		private bool _CanLock = true;
		/// <summary>
		/// When true, presses are also refused while the active session's user is locked.
		/// </summary>
		[System.ComponentModel.Category("Appearance Button"), Description("Allows the button to be locked when System_lock =true")]
		public bool CanLock
		{
			get
			{
				return _CanLock;
			}
			set
			{
				_CanLock = value;
			}
		}

		private DaltaraControlClass _DisBorderFillBlend = new DaltaraControlClass(new System.Drawing.Color[] {System.Drawing.Color.FromArgb(50, 50, 50), System.Drawing.Color.FromArgb(50, 50, 50)}, new float[] {0f, 1f});
		[Description("The ColorBlend used to draw the border when disabled")]
		public DaltaraControlClass DisBorderFillBlend
		{
			get
			{
				return _DisBorderFillBlend;
			}
			set
			{
				_DisBorderFillBlend = value;
				UpdateDimBlends();
				Invalidate();
			}
		}

		private System.Drawing.Color _DisabledTextCol = System.Drawing.Color.FromArgb(50, 50, 50);
		[Description("Get or Set the color of the disabled button Text")]
		public System.Drawing.Color DisabledTextCol
		{
			get
			{
				return _DisabledTextCol;
			}
			set
			{
				_DisabledTextCol = value;
				Invalidate();
			}
		}

		private System.Drawing.Image _Image;
		public System.Drawing.Image Image
		{
			get
			{
				return _Image;
			}
			set
			{
				_Image = value;
				Invalidate();
			}
		}

		private System.Drawing.ContentAlignment _ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
		public System.Drawing.ContentAlignment ImageAlign
		{
			get
			{
				return _ImageAlign;
			}
			set
			{
				_ImageAlign = value;
				Invalidate();
			}
		}

		private System.Drawing.Size _ImageSize = new System.Drawing.Size(16, 16);
		public System.Drawing.Size ImageSize
		{
			get
			{
				return _ImageSize;
			}
			set
			{
				_ImageSize = value;
				Invalidate();
			}
		}

		private System.Drawing.PointF _ImagePosition = new System.Drawing.PointF(-1, -1);
		public System.Drawing.PointF ImagePosition
		{
			get
			{
				return _ImagePosition;
			}
			set
			{
				_ImagePosition = value;
				Invalidate();
			}
		}

		private System.Windows.Forms.ImageList _Imagelist = new System.Windows.Forms.ImageList();
		public System.Windows.Forms.ImageList Imagelist
		{
			get
			{
				return _Imagelist;
			}
			set
			{
				_Imagelist = value;
				Invalidate();
			}
		}

		private int _ImageIndex;
		/// <summary>
		/// Values outside 0 to Images.Count-1, or any value while the list is empty, are ignored
		/// without changing ImageIndex. Accepted values also replace Image with that list image.
		/// </summary>
		public int ImageIndex
		{
			get
			{
				return _ImageIndex;
			}
			set
			{
				if (Imagelist.Images.Count > 0 && value >= 0 & value < Imagelist.Images.Count)
				{
					_ImageIndex = value;
					Image = Imagelist.Images[value];
					Invalidate();
				}
			}
		}

		private cFocalPoints _FocalPoints = new cFocalPoints(0.5f, 0.5f, 0, 0);
		public cFocalPoints FocalPoints
		{
			get
			{
				return _FocalPoints;
			}
			set
			{
				_FocalPoints = value;
				Invalidate();
			}
		}

		/// <summary>
		/// Sets user painting with double buffering and transparent background support, a default
		/// size of 90x25, white bold text, and a 200 ms Timer1 that ends the release highlight. It
		/// then wires the base mouse events to the handlers that raise the button's own events.
		/// </summary>
		public but_IndentedRound()
		{

			//This call is required by the Windows Form Designer.
			InitializeComponent();

			//Add any initialization after the InitializeComponent() call
			SetStyle(System.Windows.Forms.ControlStyles.UserPaint | System.Windows.Forms.ControlStyles.ResizeRedraw | System.Windows.Forms.ControlStyles.SupportsTransparentBackColor | System.Windows.Forms.ControlStyles.AllPaintingInWmPaint | System.Windows.Forms.ControlStyles.DoubleBuffer, true);
			Size = new System.Drawing.Size(90, 25);
			ForeColor = System.Drawing.Color.White;
			BackColor = System.Drawing.Color.Transparent;
			Font = eFont.Font("Arial", 10, System.Drawing.FontStyle.Bold);
			Timer1.Interval = 200;
			Timer1.Enabled = false;
			MouseDoubleClick += Button_MouseDoubleClick;
			Click += Button_click;
			MouseDown += Button_MouseDown;
			MouseUp += Button_MouseUp;
		}

		protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
		{
			// The quality settings are fixed here on every paint. The TextSmoothingMode property
			// is not read.
			e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;

			BackColor = System.Drawing.Color.Transparent;

			System.Drawing.Pen border;
			System.Drawing.Color txtColor, auxColor;

			// Chooses text colours and fill type. A disabled button uses the disabled colours with
			// a Solid fill. An enabled button sets Locked from the authority check: authorised
			// buttons use HighlightForeColor while highlighted and restore DefaultFillType from
			// FillType, while unauthorised buttons keep ForeColor and the last fill type.
			if (Enabled == true)
			{
				if (daltaRa.Data.Authority.IsAuthorised(_AuthTask) == true)
				{
					_Locked = false;
					if (HLState == false)
						txtColor = ForeColor;
					else
						txtColor = HighlightForeColor;
					auxColor = AuxForeColor;
					DefaultFillType = FillType;
				}
				else
				{
					_Locked = true;
					txtColor = ForeColor;
					auxColor = AuxForeColor;
				}
			}
			else
			{
				txtColor = _DisabledTextCol;
				auxColor = _DisabledAuxTextCol;
				DefaultFillType = eFillType.Solid;
			}
			DaltaraControlClass SurroundColor_EdgeBlend = SetEdgeBlend(this.SurroundColor);

			if (Style == eStyle.Round)
			{
				if (!string.IsNullOrEmpty(this.AuxText))
					AuxTextHeight = (int)Math.Round(e.Graphics.MeasureString(this.AuxText, this.AuxFont).Height);
				// A square Round control with aux text grows by AuxTextHeight +
				// TextSpaceUnderButton so the caption fits under the circle. Once Height differs
				// from Width the growth does not repeat. The resize queues another paint because
				// ResizeRedraw is set.
				if (!string.IsNullOrEmpty(this.AuxText) & this.Height == this.Width)
				{
					this.Height += this.AuxTextHeight + this.TextSpaceUnderButton;
				}

				ButtonArea = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, this.Size.Width, this.Size.Height), this.Padding);
				if (BorderWidth > 0)
				{
					// Round style uses Width for both sides, so the circle's diameter follows the
					// width and any extra height stays free for the aux caption. For example,
					// width 60 and EdgeWidth 3 give an outer square of 59x59 and an inner square
					// at (3,3) of 53x53, each before Padding is applied.
					ButtonArea_Outer = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, this.Size.Width - 1, this.Size.Width - 1), this.Padding);
					ButtonArea_Inner = Helpers.AdjustRect(new System.Drawing.RectangleF(this._EdgeWidth, this._EdgeWidth, this.Size.Width - 1 - this._EdgeWidth * 2, this.Size.Width - 1 - this._EdgeWidth * 2), this.Padding);
				}
				else
				{
					// An empty outer rectangle tells the code below to skip the edge ring.
					ButtonArea_Outer = default(System.Drawing.RectangleF);
					ButtonArea_Inner = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, this.Size.Width - 1, this.Size.Width - 1), this.Padding);
				}
			}
			else if (Style == eStyle.Normal)
			{

				this.ButtonArea = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, Size.Width, Size.Height), this.Padding); //Where the button will be drawned
				if (this.BorderWidth > 0)
				{ //If no Border then no need to define those areas
					this.ButtonArea_Outer = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, Size.Width - 1, Size.Height - 1), this.Padding); // So the border can be drawned
					this.ButtonArea_Inner = Helpers.AdjustRect(new System.Drawing.RectangleF(this._EdgeWidth, this._EdgeWidth, Size.Width - 1 - this._EdgeWidth * 2, Size.Height - 1 - this._EdgeWidth * 2), this.Padding); //The inner area to create the other details
				}
				else
				{
					ButtonArea_Outer = default(System.Drawing.RectangleF);
					ButtonArea_Inner = Helpers.AdjustRect(new System.Drawing.RectangleF(0, 0, Size.Width - 1, Size.Height - 1), this.Padding); //The inner area to create the other details
				}
			}


			// Paints the edge ring as a filled outer shape. The inner shape is painted over it
			// afterwards, so only the band between the two stays visible.
			if (!ButtonArea_Outer.IsEmpty)
			{
				System.Drawing.Drawing2D.GraphicsPath Path_Border;
				if (Style == eStyle.Round)
				{
					Path_Border = GetPath_Border();
				}
				else
				{
					Path_Border = Helpers.GetRoundedRectPath(this.ButtonArea, this.Corners, true);
				}

				// The two white colours only satisfy the constructor. InterpolationColors replaces
				// them with the chosen blend.
				using (System.Drawing.Drawing2D.LinearGradientBrush LGBrush = new System.Drawing.Drawing2D.LinearGradientBrush(this.ButtonArea_Outer, System.Drawing.Color.White, System.Drawing.Color.White, this.FillTypeLinear))
				{
					System.Drawing.Drawing2D.ColorBlend MyColorBlend = new System.Drawing.Drawing2D.ColorBlend();
					if (HL_EdgeState == false)
					{
						MyColorBlend.Colors = SurroundColor_EdgeBlend.iColor;
						MyColorBlend.Positions = SurroundColor_EdgeBlend.iPoint;
					}
					else
					{
						MyColorBlend.Colors = _HL_EdgeColorBlend.iColor;
						MyColorBlend.Positions = _HL_EdgeColorBlend.iPoint;
					}
					LGBrush.InterpolationColors = MyColorBlend;
					e.Graphics.FillPath(LGBrush, Path_Border);
				}
				Path_Border = null;
			}

			System.Drawing.Drawing2D.GraphicsPath Path_Inner;
			if (Style == eStyle.Round)
			{
				Path_Inner = GetPath_Inner();
			}
			else
			{
				Path_Inner = Helpers.GetRoundedRectPath(ButtonArea, this.Corners, true);
			}

			// A BackgroundImage suppresses the fill entirely, leaving the base background drawing
			// in place.
			if (this.BackgroundImage == null)
			{
				switch (DefaultFillType)
				{
					case eFillType.Solid:
						{
							using (System.Drawing.SolidBrush brush = new System.Drawing.SolidBrush(GetFill()))
							{
								e.Graphics.FillPath(brush, Path_Inner);
							}

							break;
						}

					case eFillType.GradientPath:
						{

							// Path gradient centred within the control: a CenterPoint of (0.5,
							// 0.5) on a 90x25 control puts the centre at (45, 12.5).
							using (System.Drawing.Drawing2D.PathGradientBrush PGBrush = new System.Drawing.Drawing2D.PathGradientBrush(Path_Inner))
							{
								System.Drawing.Drawing2D.ColorBlend MyColorBlend = new System.Drawing.Drawing2D.ColorBlend();
								MyColorBlend.Colors = GetFillBlend().iColor;
								MyColorBlend.Positions = GetFillBlend().iPoint;
								PGBrush.FocusScales = FocalPoints.FocusScales();
								PGBrush.CenterPoint = new System.Drawing.PointF(this.Width * FocalPoints.CenterPoint().X, this.Height * FocalPoints.CenterPoint().Y);
								PGBrush.InterpolationColors = MyColorBlend;
								e.Graphics.FillPath(PGBrush, Path_Inner);
							}

							break;
						}

					case eFillType.GradientLinear:
						{
							// The gradient spans ButtonArea_Inner while the path being filled
							// comes from ButtonArea or the inner ellipse. Black is only a
							// placeholder that InterpolationColors overrides.
							using (System.Drawing.Drawing2D.LinearGradientBrush LGBrush = new System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea_Inner, System.Drawing.Color.Black, System.Drawing.Color.Black, FillTypeLinear))
							{
								System.Drawing.Drawing2D.ColorBlend MyColorBlend = new System.Drawing.Drawing2D.ColorBlend();
								MyColorBlend.Colors = this.GetFillBlend().iColor;
								MyColorBlend.Positions = this.GetFillBlend().iPoint;
								LGBrush.InterpolationColors = MyColorBlend;
								e.Graphics.FillPath(LGBrush, Path_Inner);
							}

							break;
						}
				}
			}

			// Builds a 1-pixel inset pen with a vertical BorderFillBlend gradient to outline the
			// inner shape. The colours come from the field and the positions from the property,
			// which return the same object.
			using (System.Drawing.Drawing2D.LinearGradientBrush LGBrush = new System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea_Inner, System.Drawing.Color.White, System.Drawing.Color.White, System.Drawing.Drawing2D.LinearGradientMode.Vertical))
			{
				System.Drawing.Drawing2D.ColorBlend MyColorBlend = new System.Drawing.Drawing2D.ColorBlend();
				MyColorBlend.Colors = _BorderFillBlend.iColor;
				MyColorBlend.Positions = BorderFillBlend.iPoint;
				LGBrush.InterpolationColors = MyColorBlend;

				border = new System.Drawing.Pen(LGBrush, 1);
				border.Alignment = System.Drawing.Drawing2D.PenAlignment.Inset;
			}

			e.Graphics.DrawPath(border, Path_Inner);
			border.Dispose();
			Path_Inner.Dispose();
			// Must run after the areas above are set, because it derives the text and image
			// positions from ButtonArea_Inner and ButtonArea.
			SetImageAndText(e.Graphics);
			if (!(Image is null))
			{
				// With Stretch layout the image keeps its aspect ratio: its longer side is scaled
				// to the inner width minus sn(2), and it is centred using the inner width on both
				// axes. For example, a 32x16 image with scale k is drawn 32k by 16k. Otherwise it
				// is drawn at Imagept at ImageSize, whatever the image's own size.
				if (this.BackgroundImageLayout == System.Windows.Forms.ImageLayout.Stretch)
				{
					this.CreateGraphics().Dispose();
					int width = Image.Width;
					int height = Image.Height;
					float scale = 1;
					if (height > width)
						scale = (ButtonArea_Inner.Width - SysTools.sn(2)) / height;
					else
						scale = (ButtonArea_Inner.Width - SysTools.sn(2)) / width;
					width = (int)Math.Round(width * scale);
					height = (int)Math.Round(height * scale);
					e.Graphics.DrawImage(Image, ButtonArea_Inner.X + (int)Math.Round(ButtonArea_Inner.Width / (float)2 - width / (double)2), ButtonArea_Inner.Y + (int)Math.Round(ButtonArea_Inner.Width / (float)2 - height / (double)2), width, height);
				}
				else
				{
					e.Graphics.DrawImage(Image, Imagept.X, Imagept.Y, this.ImageSize.Width, this.ImageSize.Height);
				}
			}

			//Text
			if (!string.IsNullOrEmpty(this.Text) | !string.IsNullOrEmpty(this.AuxText))
			{
				if (!string.IsNullOrEmpty(Text))
				{
					// Uses the colour chosen at the top of OnPaint and the alignment-derived
					// StringFormat for TextAlign.
					e.Graphics.DrawString(Text, Font, new System.Drawing.SolidBrush(txtColor), this.TextArea, Helpers.DesignerRectTracker.GetStringFormat(TextAlign));
				}

				if (!string.IsNullOrEmpty(AuxText))
				{
					e.Graphics.DrawString(AuxText, _AuxFont, new System.Drawing.SolidBrush(auxColor), this.TextArea2, Helpers.DesignerRectTracker.GetStringFormat(this.AuxTextAlign));
				}
			}
		}

		/// <summary>
		/// Builds a three-stop edge gradient by subtracting 114 and then 14 from each RGB channel,
		/// clamping at 0. White gives (141,141,141) at 0 and (241,241,241) at 0.5 and 1, the same
		/// stops as the default EdgeFillBlend. A channel of 100 becomes 0 for the first stop and 86
		/// for the second. Alpha is dropped, so the result is always opaque.
		/// </summary>
		public DaltaraControlClass SetEdgeBlend(System.Drawing.Color SurroundColor)
		{
			Color[] clrBlend = new Color[2];
			int[] delta = new int[2];
			const int MIN_COLOR_THRESHOLD = 0;

			delta[0] = 114;
			delta[1] = 14;
			for (int counter = 0; counter <= 1; counter++)
			{
				int tmp_R;
				int tmp_G;
				int tmp_B;
				if (SurroundColor.R - delta[counter] < MIN_COLOR_THRESHOLD)
				{
					tmp_R = MIN_COLOR_THRESHOLD;
				}
				else
				{
					tmp_R = SurroundColor.R - delta[counter];
				}
				if (SurroundColor.G - delta[counter] < MIN_COLOR_THRESHOLD)
				{
					tmp_G = MIN_COLOR_THRESHOLD;
				}
				else
				{
					tmp_G = SurroundColor.G - delta[counter];
				}
				if (SurroundColor.B - delta[counter] < MIN_COLOR_THRESHOLD)
				{
					tmp_B = MIN_COLOR_THRESHOLD;
				}
				else
				{
					tmp_B = SurroundColor.B - delta[counter];
				}
				clrBlend[counter] = System.Drawing.Color.FromArgb(tmp_R, tmp_G, tmp_B);
			}
			// The second colour is repeated so that the gradient is flat over its last half.
			System.Drawing.Color[] clrBlend2 = new Color[] {clrBlend[0], clrBlend[1], clrBlend[1]};
			return new DaltaraControlClass(clrBlend2, new float[] {0.0f, 0.5f, 1.0f});
		}

		/// <summary>
		/// Ellipse of ButtonArea_Outer. This is also used for the double-click hit test in both
		/// styles.
		/// </summary>
		private System.Drawing.Drawing2D.GraphicsPath GetPath_Border()
		{
			System.Drawing.Drawing2D.GraphicsPath GP_border = new System.Drawing.Drawing2D.GraphicsPath();
			GP_border.AddEllipse(ButtonArea_Outer);
			return GP_border;
		}

		private System.Drawing.Drawing2D.GraphicsPath GetPath_Inner()
		{
			System.Drawing.Drawing2D.GraphicsPath GP_Inner = new System.Drawing.Drawing2D.GraphicsPath();
			GP_Inner.AddEllipse(ButtonArea_Inner);
			return GP_Inner;
		}

		/// <summary>
		/// Positions content for the current press state. TextArea is the inner area less
		/// TextMargin, moved down 1 px while pressed. Imagept is the aligned image origin offset
		/// into the inner area. TextArea2 passes ButtonArea a top padding of its height minus
		/// AuxTextHeight (for example 85 - 20 = 65), leaving a strip at the bottom for the aux
		/// caption.
		/// </summary>
		private void SetImageAndText(System.Drawing.Graphics g)
		{
			PressedOffset = 0;
			if (MouseDrawState == eMouseDrawState.Down)
			{
				PressedOffset = 1;
			}


			ImageSizeUse = this.ImageSize;

			TextArea = Helpers.AdjustRect(ButtonArea_Inner, this._TextMargin);
			ImageArea = ButtonArea_Inner;

			TextArea.Y += PressedOffset;
			Imagept = ImageLocation(Helpers.DesignerRectTracker.GetStringFormat(this.ImageAlign), ButtonArea_Inner.Size, (System.Drawing.SizeF)ImageSizeUse);
			Imagept.X += ButtonArea_Inner.X;
			Imagept.Y += ButtonArea_Inner.Y;

			TextArea2 = Helpers.AdjustRect(this.ButtonArea, new System.Windows.Forms.Padding(0, (int)Math.Round(this.ButtonArea.Height - this.AuxTextHeight), 0, 0));
		}

		/// <summary>
		/// Maps the horizontal and vertical alignment of a StringFormat to an image offset inside
		/// Area, with a 2 px margin on the Near and Far sides. Example: an 80x20 area and a 16x16
		/// image centred horizontally and Near vertically give (32, 2). The offset is negative when
		/// the image is larger than the area.
		/// </summary>
		private System.Drawing.PointF ImageLocation(System.Drawing.StringFormat sf, System.Drawing.SizeF Area, System.Drawing.SizeF ImageArea)
		{
			System.Drawing.PointF p;
			p = new System.Drawing.PointF();
			switch (sf.Alignment)
			{
				case System.Drawing.StringAlignment.Center:
					{
						p.X = (Area.Width - ImageArea.Width) / 2;
						break;
					}

				case System.Drawing.StringAlignment.Near:
					{
						p.X = 2;
						break;
					}

				case System.Drawing.StringAlignment.Far:
					{
						p.X = Area.Width - ImageArea.Width - 2;
						break;
					}
			}

			switch (sf.LineAlignment)
			{
				case System.Drawing.StringAlignment.Center:
					{
						p.Y = (Area.Height - ImageArea.Height) / 2;
						break;
					}

				case System.Drawing.StringAlignment.Near:
					{
						p.Y = 2;
						break;
					}

				case System.Drawing.StringAlignment.Far:
					{
						p.Y = Area.Height - ImageArea.Height - 2;
						break;
					}
			}

			return p;
		}

		/// <summary>
		/// Rebuilds _DisabledBlend from ColorFillBlend, passing each colour through
		/// Helpers.GrayTheColor while keeping its position. The arrays are cloned first so that
		/// edits never touch the live fill blend.
		/// </summary>
		private void UpdateDimBlends()
		{
			this._ClickColorBlend = (System.Drawing.Color[])_ColorFillBlend.iColor.Clone();
			_DisabledBlend = new DaltaraControlClass((System.Drawing.Color[])_ColorFillBlend.iColor.Clone(), (float[])_ColorFillBlend.iPoint.Clone());
			{
				System.Drawing.Color color;
				int index = 0;
				var loopTo = _ColorFillBlend.iColor.Length - 1;
				for (; index <= loopTo; index++)
				{
					color = _ColorFillBlend.iColor[index];
					_DisabledBlend.iColor[index] = Helpers.GrayTheColor(color);
					_DisabledBlend.iPoint[index] = _ColorFillBlend.iPoint[index];
				}
			}
		}

		private void UpdateDimColors()
		{
			_DisabledSolid = Helpers.GrayTheColor(_ColorFillSolid);
		}

		/// <summary>
		/// Blend for GradientLinear and GradientPath fills: the click blend while pressed or
		/// highlighted, the normal blend otherwise, and the dimmed blend when disabled.
		/// </summary>
		private DaltaraControlClass GetFillBlend()
		{
			if (Enabled == true)
			{
				if (MouseDrawState == eMouseDrawState.Down | this._HLState == true)
				{
					return this._HLColorCLick;
				}
				else
				{
					return this._ColorFillBlend;
				}
			}
			else
				return this._DisabledBlend;
		}

		/// <summary>
		/// Colour for Solid fills. When disabled it returns the second colour of ColorFillBlend, so
		/// that blend needs at least two colours.
		/// </summary>
		private System.Drawing.Color GetFill()
		{
			if (Enabled == true)
			{
				if (MouseDrawState == eMouseDrawState.Down | this._HLState == true)
				{
					return _HLColorCLickSolid;
				}
				else
				{
					return _ColorFillSolid;
				}
			}
			else
				return this._ColorFillBlend.iColor[1];
		}

		private DaltaraControlClass GetBorderFillBlend()
		{
			return this._BorderFillBlend;
		}


		/// <summary>
		/// Double click in normal mode: ignored while locked. Otherwise it raises ButDoubleCLick
		/// and, when the point lies outside the outer ellipse, posts a bare WM_LBUTTONDBLCLK to the
		/// parent. In help mode it writes an audit line, stops the flash and raises ButDoubleCLick
		/// without any lock check.
		/// </summary>
		private void Button_MouseDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (AsHelpButton == false)
			{
				if (Locked | (CanLock & daltaRa.Common.ActiveSession.User.IsLocked))
				{
					return;
				}

				daltaRa.Common.ActiveSession.SetNextLogoff(0);

				if (Locked == false)
				{
					if (!(ButDoubleCLick is null))
					{
						this.ButDoubleCLick(this, e);
					}
					// The Delete Button also has Double Click so to avoid passing Doube Click Button Messages to parent
					if (GetPath_Border().IsVisible(e.X, e.Y) == false)
					{
						SendMessage(Parent.Handle, WM_LBUTTONDBLCLK, System.IntPtr.Zero, System.IntPtr.Zero);
					}
				}
			}
			else
			{
				Common.SysAudit.WriteAuditButton(Common.AppGlobals.MyActiveForm + "\t Button Press: \t" + this.Text + "\t( ButDoubleClick Event)");
				this.Flashrate = 0;
				this.HL_EdgeState = false;
				if (!(ButDoubleCLick is null))
				{
					this.ButDoubleCLick(this, e);
				}
			}
		}


		/// <summary>
		/// Help-mode click: makes this the active help button, saves ForeColor for the flash, and
		/// sets Flashrate 0.5, which starts Timer2 at 500 ms. StartTime is set after the timer
		/// starts, but the first tick comes only after the interval, so Timer2_Tick sees the new
		/// time.
		/// </summary>
		public void Button_click(object sender, System.EventArgs e)
		{

			if (AsHelpButton == true)
			{
				Declarations.ActiveHelpBut_New = this;
				this.HL_EdgeState = true;
				default_fore_color = this.ForeColor;
				this.Flashrate = 0.5F;
				this.StartTime = System.DateTime.Now;
			}
		}

		/// <summary>
		/// Normal mode: a locked press is ignored. ButPressed is set before the double-click check,
		/// so the matching MouseUp still runs. A second press (Clicks == 2) only sets DoublePressed
		/// and raises no ButCLick. A first press highlights, raises ButCLick then ButMouseDown, and
		/// starts the repeat timer when AutoScroll and ScrollPause allow.
		/// </summary>
		public void Button_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (AsHelpButton == true)
			{
				_HLState = true;
				// Repaints synchronously while MouseDrawState still holds its old value. The
				// highlight alone selects the click colours, and the pressed text offset appears
				// on a later paint.
				this.Invalidate(System.Drawing.Rectangle.Round(ButtonArea_Inner));
				this.Refresh();
				this.MouseDrawState = eMouseDrawState.Down;
				Timer.Enabled = false;
			}
			else
			{
				if (Locked | (CanLock & daltaRa.Common.ActiveSession.User.IsLocked))
				{
					return;
				}

				daltaRa.Common.ActiveSession.SetNextLogoff(0);

				this.ButPressed = true;

				this.DoublePressed = false;
				if (Locked == false && e.Clicks == 2)
				{
					this.DoublePressed = true;
					return;
				}

				_HLState = true;
				this.Invalidate(System.Drawing.Rectangle.Round(this.ButtonArea_Inner));
				this.Refresh();

				this.MouseDrawState = eMouseDrawState.Down;

				if (!(ButCLick is null))
				{
					this.ButCLick(this, e);
				}
				if (!(ButMouseDown is null))
				{
					this.ButMouseDown(this, e);
				}

				if (AutoScroll && ScrollPause > 0)
				{
					Timer.Interval = ScrollPause;
					Timer.Enabled = true;
				}
				else
				{
					Timer.Enabled = false;
				}
			}
		}


		/// <summary>
		/// Releases that have no recorded press are ignored. With AutoScroll the highlight is
		/// cleared at once. Otherwise Timer1 clears it after its interval (200 ms from the
		/// constructor), so even a quick click stays visible. Help mode skips the lock and
		/// ButPressed checks.
		/// </summary>
		public void Button_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (AsHelpButton == true)
			{
				this.MouseDrawState = eMouseDrawState.Up;
				Timer1.Enabled = true;
			}
			else
			{
				if (Locked | (CanLock & daltaRa.Common.ActiveSession.User.IsLocked))
				{
					return;
				}

				if (ButPressed == false)
					return;

				if (!(ButMouseUp is null))
				{
					ButMouseUp(this, e);
				}

				ButPressed = false;
				this.MouseDrawState = eMouseDrawState.Up;
				if (AutoScroll)
				{
					Timer.Enabled = false;
					this.HLState = false;
					this.Invalidate();
					this.Refresh();
				}
				else
				{
					Timer1.Enabled = true;
				}
			}
		}


		protected override bool ProcessMnemonic(char charCode)
		{
			if (CanSelect && System.Windows.Forms.Control.IsMnemonic(charCode, Text))
			{
				Select();
				// Alt plus the mnemonic key raises ButCLick with empty mouse data and
				// MouseButtons.None, unless the button or the session user is locked.
				if (!(Locked | (CanLock & daltaRa.Common.ActiveSession.User.IsLocked)))
				{
					ButCLick?.Invoke(this, new System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0));
				}
				// Returning true consumes the key, even when a lock suppresses the event.
				return true;
			}
			else
				return false;
		}


		/// <summary>
		/// One-shot: it disables itself and repaints without the highlight. It writes the field
		/// directly so that MouseDrawState keeps its Up value.
		/// </summary>
		private void Timer1_Tick(object sender, System.EventArgs e)
		{
			Timer1.Enabled = false;
			this._HLState = false; //It will draw the button normal
			this.Invalidate();
			this.Refresh();
		}


		/// <summary>
		/// Auto-repeat while held. Each tick raises ButCLick with null event args, so handlers must
		/// accept null, and the next interval is shortened by ScrollAccelRate but not below 100 ms.
		/// With the defaults 300 and 30 the interval runs 300, 270, ... 120, then stays at 100. The
		/// first tick after release stops the timer and clears the highlight.
		/// </summary>
		private void Timer_Tick(object sender, System.EventArgs e)
		{
			if (ButPressed && Enabled && ScrollPause != 0)
			{
				if (!(ButCLick is null))
				{
					ButCLick(this, null);
				}

				Timer.Interval -= _ScrollAccelRate;
				if (Timer.Interval < 100)
				{
					Timer.Interval = 100;
				}
			}
			else
			{
				Timer.Enabled = false;
				this.HLState = false;
			}
		}

		//NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.
		//Do not modify it using the code editor.
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this._Timer1 = new System.Windows.Forms.Timer(components);
			this._Timer1.Tick += this.Timer1_Tick;
			_Timer = new System.Windows.Forms.Timer(components);
			_Timer.Tick += this.Timer_Tick;
			this._Timer2 = new System.Windows.Forms.Timer(components);
			this._Timer2.Tick += this.Timer2_Tick;
			this.SuspendLayout();
			this.ResumeLayout(false);
		}

		/// <summary>
		/// While less than 10 seconds have passed since StartTime, each tick toggles the edge
		/// highlight and switches the text between the saved colour and orange. After that it stops
		/// the flash, restores black text and clears StartTime. If Flashrate was set without a help
		/// click, StartTime is the default value, so the first tick already takes the stopping
		/// branch.
		/// </summary>
		private void Timer2_Tick(object sender, System.EventArgs e)
		{
			if (Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Second, 10, StartTime) > System.DateTime.Now)
			{
				if (_HL_EdgeState == true)
				{
					_HL_EdgeState = false;
					this.ForeColor = default_fore_color;
				}
				else
				{
					_HL_EdgeState = true;
					this.ForeColor = Skin_1.Skin.DarkOrange;
				}
			}
			else
			{
				this.Flashrate = 0;
				Declarations.ActiveHelpBut_New = this;
				this.HL_EdgeState = false;
				this.ForeColor = Skin_1.Skin.Black;
				this.StartTime = default(System.DateTime);
			}
			this.Invalidate();
		}
	}
}
#pragma warning restore 108
