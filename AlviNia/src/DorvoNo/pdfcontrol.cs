/*
 * Hosts a PDF view in a WinForms user control. An inner panel shows the page image, and the
 * vertical scroll bar scrolls it by setting the panel's Top to minus the bar's value. The
 * horizontal scroll bar's value serves as the current page number. A wrapped pdf object does the
 * document work, and its events are forwarded through this control's own public events. A mouse-up
 * on the panel either completes a selection rectangle, reports a right-click inside it, or treats
 * a mostly vertical drag as a scroll and then raises PDF_MouseUp later from a timer. Exceptions in
 * these handlers are caught and cleared instead of propagating.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace DorvoNo
{
	[DesignerGenerated]
	public partial class PDFControl : UserControl, IMessageFilter, DorvoNo.iPDFControl
	{
		/// <summary>
		/// Container for designer components such as the timer; disposed in Dispose.
		/// </summary>
		private IContainer components;

		private Panel _Panel1;

		private HScrollBar _HScrollBar1;

		private VScrollBar _VScrollBar1;

		/// <summary>
		/// Delays the PDF_MouseUp event after a mouse-up; Panel1_MouseUp resets its interval from
		/// DoubleClickSpeed before each start.
		/// </summary>
		private Timer _RightDoubleClickTimer;

		/// <summary>
		/// Win32 message and system-command numbers (WM_DROPFILES, WM_SYSCOMMAND and the minimize,
		/// maximize and restore commands), written as decimal values.
		/// </summary>
		private const int WM_DROPFILES = 563;

		private const int WM_SYSCOMMAND = 274;

		private const int SC_MINIMIZE = 61472;

		private const int SC_MAXIMIZE = 61488;

		private const int SC_RESTORE = 61728;

		/// <summary>
		/// True once a left-button drag has produced a selection rectangle in DragRect; while true,
		/// left releases repaint the panel and right releases raise MouseInBox instead of
		/// drag-scrolling.
		/// </summary>
		private bool RectExists;

		private string MouseWheelLock;

		private Point NewLocation;

		private Size NewSize;

		private bool PDFControl_ResizeLock;

		public const string ClassId = "086B754E-4DBB-4b3e-AA41-85188AD6EEAA";

		public const string InterfaceId = "4CC89BB2-7DF2-468e-92D5-804E2DDF2D7A";

		public const string EventsId = "9E55BFA7-1C75-4835-9829-A8610C99F59A";

		private byte[] Mem_variant;

		/// <summary>
		/// Selection rectangle in panel coordinates; on mouse-up its X and Y are read as the point
		/// the drag started from, then replaced by the normalized top-left corner.
		/// </summary>
		private RectangleF DragRect;

		private RectangleF[] Adornments;

		/// <summary>
		/// When true, a mouse-up is not treated as a drag-scroll.
		/// </summary>
		private bool MouseInRect;

		private bool RectDragging;

		private bool RectResizing;

		private int ActiveAdornment;

		private Point MousePos;

		private SolidBrush BackBrush;

		/// <summary>
		/// Index 0 holds a solid pen and index 1 a dashed pen, both in ForeColor, created in
		/// PDFControl_Load.
		/// </summary>
		private Pen[] LinePen;

		/// <summary>
		/// Rich text box whose inner RichTextBox RenderRTF2PDF hands to the pdf object.
		/// </summary>
		private RichTextBoxEx LastBox;

		/// <summary>
		/// Path of the loaded document; while it is an empty string, Panel1_MouseUp skips the
		/// left-button selection branch.
		/// </summary>
		private string PDFPath;

		private pdf _pdf;

		/// <summary>
		/// String flag set to "true" while Panel1_MouseUp performs a drag-scroll and reset to an
		/// empty string afterward, also on error, so a mouse-up arriving in that window skips
		/// scrolling.
		/// </summary>
		private string Vlock;

		private string HLock;

		/// <summary>
		/// Where a drag started; Panel1_MouseUp scrolls only when both are positive, and clears
		/// StartYMove after use so a later release cannot reuse the same start.
		/// </summary>
		private int StartYMove;

		private int StartXMove;

		private long LastPage;

		private int vScrollBar1Last;

		/// <summary>
		/// Mirrors HScrollBar1.Value, which this control treats as the current page number.
		/// </summary>
		private int Current_Page;

		private bool Jump2Top;

		private string resetVscrollbarLock;

		/// <summary>
		/// Sender and arguments of the last mouse-up that scheduled the timer, kept so
		/// RightDoubleClickTimer_Tick can pass them on in PDF_MouseUp.
		/// </summary>
		private object tsender;

		private EventArgs te;

		private bool UsePosition;

		/// <summary>
		/// When it equals "wasdouble", the next drag-scroll-eligible mouse-up does not start the
		/// delayed PDF_MouseUp; that mouse-up then resets it to an empty string.
		/// </summary>
		private string RightButtonPos;

		private Point LastPageMenuPos;

		/// <summary>
		/// In milliseconds; the delayed PDF_MouseUp waits 50 ms longer than this. Example: 500
		/// gives a 550 ms timer interval.
		/// </summary>
		private int DoubleClickSpeed;

		private bool ComingFromValueChanged;

		/// <summary>
		/// Backing delegates for the public events below; each is copied to a local before its null
		/// check when raised, so an unsubscribe between check and call cannot leave a null to
		/// invoke.
		/// </summary>
		private PDFControl.PageOFEventHandler PageOFEvent;

		private PDFControl.PageRenderedEventHandler PageRenderedEvent;

		private PDFControl.GotNewFileNameEventHandler GotNewFileNameEvent;

		private PDFControl.PDF_MouseUpEventHandler PDF_MouseUpEvent;

		private PDFControl.PDF_DoubeClickOnEmptyDocEventHandler PDF_DoubeClickOnEmptyDocEvent;

		private PDFControl.Set_AdornmentCursorEventHandler Set_AdornmentCursorEvent;

		private PDFControl.MouseInEventHandler MouseInEvent;

		private PDFControl.MouseInBoxEventHandler MouseInBoxEvent;

		private PDFControl.DocumentIsEncryptedEventHandler DocumentIsEncryptedEvent;

		private PDFControl.Open_PassEventHandler Open_PassEvent;

		private PDFControl.DocumentIsNotEncryptedEventHandler DocumentIsNotEncryptedEvent;

		private PDFControl.PageChangedEventHandler PageChangedEvent;

		private PDFControl.FileDroppedEventHandler FileDroppedEvent;

		private PDFControl.Selravio_HighestLicenseCountEventHandler Selravio_HighestLicenseCountEvent;

		public int SelravioHighestLicenseCount;

		private PDFControl.TriggerEventsEventHandler TriggerEventsEvent;

		/// <summary>
		/// Replacing the panel detaches the mouse, click and paint handlers from the old instance
		/// and attaches them to the new one, so assigning this property is what wires the panel's
		/// events. Removal works because fresh delegates to the same method and target compare
		/// equal.
		/// </summary>
		internal virtual Panel Panel1
		{
			[DebuggerNonUserCode]
			get
			{
				return this._Panel1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			[DebuggerNonUserCode]
			set
			{
				MouseEventHandler mouseUpHandler = new MouseEventHandler(this.Panel1_MouseUp);
				MouseEventHandler mouseMoveHandler = new MouseEventHandler(this.Panel1_MouseMove);
				EventHandler mouseHoverHandler = new EventHandler(this.Panel1_MouseHover);
				EventHandler mouseEnterHandler = new EventHandler(this.Panel1_MouseEnter);
				MouseEventHandler mouseDownHandler = new MouseEventHandler(this.Panel1_MouseDown);
				MouseEventHandler mouseDoubleClickHandler = new MouseEventHandler(this.Panel1_MouseDoubleClick);
				EventHandler clickHandler = new EventHandler(this.Panel1_Click);
				PaintEventHandler paintHandler = new PaintEventHandler(this.Panel1_Paint);
				if (this._Panel1 != null)
				{
					this._Panel1.MouseUp -= mouseUpHandler;
					this._Panel1.MouseMove -= mouseMoveHandler;
					this._Panel1.MouseHover -= mouseHoverHandler;
					this._Panel1.MouseEnter -= mouseEnterHandler;
					this._Panel1.MouseDown -= mouseDownHandler;
					this._Panel1.MouseDoubleClick -= mouseDoubleClickHandler;
					this._Panel1.Click -= clickHandler;
					this._Panel1.Paint -= paintHandler;
				}
				this._Panel1 = value;
				if (this._Panel1 != null)
				{
					this._Panel1.MouseUp += mouseUpHandler;
					this._Panel1.MouseMove += mouseMoveHandler;
					this._Panel1.MouseHover += mouseHoverHandler;
					this._Panel1.MouseEnter += mouseEnterHandler;
					this._Panel1.MouseDown += mouseDownHandler;
					this._Panel1.MouseDoubleClick += mouseDoubleClickHandler;
					this._Panel1.Click += clickHandler;
					this._Panel1.Paint += paintHandler;
				}
			}
		}

		/// <summary>
		/// Same rewiring pattern as Panel1, for the page-number scroll bar's ValueChanged and
		/// Scroll events.
		/// </summary>
		internal virtual HScrollBar HScrollBar1
		{
			[DebuggerNonUserCode]
			get
			{
				return this._HScrollBar1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			[DebuggerNonUserCode]
			set
			{
				EventHandler valueChangedHandler = new EventHandler(this.HScrollBar1_ValueChanged);
				ScrollEventHandler scrollHandler = new ScrollEventHandler(this.HScrollBar1_Scroll);
				if (this._HScrollBar1 != null)
				{
					this._HScrollBar1.ValueChanged -= valueChangedHandler;
					this._HScrollBar1.Scroll -= scrollHandler;
				}
				this._HScrollBar1 = value;
				if (this._HScrollBar1 != null)
				{
					this._HScrollBar1.ValueChanged += valueChangedHandler;
					this._HScrollBar1.Scroll += scrollHandler;
				}
			}
		}

		internal virtual VScrollBar VScrollBar1
		{
			[DebuggerNonUserCode]
			get
			{
				return this._VScrollBar1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			[DebuggerNonUserCode]
			set
			{
				ScrollEventHandler scrollHandler = new ScrollEventHandler(this.VScrollBar1_Scroll);
				// One handler serves both Scroll and ValueChanged, so setting Value in code, as
				// Panel1_MouseUp does, also runs VScrollBar1_Scroll.
				EventHandler valueChangedHandler = new EventHandler(this.VScrollBar1_Scroll);
				if (this._VScrollBar1 != null)
				{
					this._VScrollBar1.Scroll -= scrollHandler;
					this._VScrollBar1.ValueChanged -= valueChangedHandler;
				}
				this._VScrollBar1 = value;
				if (this._VScrollBar1 != null)
				{
					this._VScrollBar1.Scroll += scrollHandler;
					this._VScrollBar1.ValueChanged += valueChangedHandler;
				}
			}
		}

		/// <summary>
		/// Rewires the Tick handler when the timer instance is replaced.
		/// </summary>
		internal virtual Timer RightDoubleClickTimer
		{
			[DebuggerNonUserCode]
			get
			{
				return this._RightDoubleClickTimer;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			[DebuggerNonUserCode]
			set
			{
				EventHandler tickHandler = new EventHandler(this.RightDoubleClickTimer_Tick);
				if (this._RightDoubleClickTimer != null)
				{
					this._RightDoubleClickTimer.Tick -= tickHandler;
				}
				this._RightDoubleClickTimer = value;
				if (this._RightDoubleClickTimer != null)
				{
					this._RightDoubleClickTimer.Tick += tickHandler;
				}
			}
		}

		/// <summary>
		/// Assigning a pdf instance moves the five forwarded event subscriptions from the old
		/// instance to the new one; assigning null only detaches them.
		/// </summary>
		private pdf pdf
		{
			[DebuggerNonUserCode]
			get
			{
				return this._pdf;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			[DebuggerNonUserCode]
			set
			{
				pdf.GotNewFileNameEventHandler gotNewFileNameHandler = new pdf.GotNewFileNameEventHandler(this.pdf_GotNewFileName);
				pdf.DocumentIs_NotEncryptedEventHandler notEncryptedHandler = new pdf.DocumentIs_NotEncryptedEventHandler(this.pdf_DocumentIs_NotEncrypted);
				pdf.DocumentIs_EncryptedEventHandler encryptedHandler = new pdf.DocumentIs_EncryptedEventHandler(this.pdf_DocumentIs_Encrypted);
				pdf.TriggerEventsEventHandler triggerEventsHandler = new pdf.TriggerEventsEventHandler(this.pdf_TriggerEvents);
				pdf.OpenPassEventHandler openPassHandler = new pdf.OpenPassEventHandler(this.pdf_OpenPass);
				if (this._pdf != null)
				{
					this._pdf.GotNewFileName -= gotNewFileNameHandler;
					this._pdf.DocumentIs_NotEncrypted -= notEncryptedHandler;
					this._pdf.DocumentIs_Encrypted -= encryptedHandler;
					this._pdf.TriggerEvents -= triggerEventsHandler;
					this._pdf.OpenPass -= openPassHandler;
				}
				this._pdf = value;
				if (this._pdf != null)
				{
					this._pdf.GotNewFileName += gotNewFileNameHandler;
					this._pdf.DocumentIs_NotEncrypted += notEncryptedHandler;
					this._pdf.DocumentIs_Encrypted += encryptedHandler;
					this._pdf.TriggerEvents += triggerEventsHandler;
					this._pdf.OpenPass += openPassHandler;
				}
			}
		}

		/// <summary>
		/// Custom accessors combine and remove delegates while holding a lock on this instance,
		/// because MethodImplOptions.Synchronized on an instance method locks on this; the other
		/// events below follow the same pattern.
		/// </summary>
		public event PDFControl.PageOFEventHandler PageOF
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				PageOFEvent = (PDFControl.PageOFEventHandler)Delegate.Combine(PageOFEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				PageOFEvent = (PDFControl.PageOFEventHandler)Delegate.Remove(PageOFEvent, value);
			}
		}

		public event PDFControl.PageRenderedEventHandler PageRendered
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				PageRenderedEvent = (PDFControl.PageRenderedEventHandler)Delegate.Combine(PageRenderedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				PageRenderedEvent = (PDFControl.PageRenderedEventHandler)Delegate.Remove(PageRenderedEvent, value);
			}
		}

		public event PDFControl.GotNewFileNameEventHandler GotNewFileName
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				GotNewFileNameEvent = (PDFControl.GotNewFileNameEventHandler)Delegate.Combine(GotNewFileNameEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				GotNewFileNameEvent = (PDFControl.GotNewFileNameEventHandler)Delegate.Remove(GotNewFileNameEvent, value);
			}
		}

		public event PDFControl.PDF_MouseUpEventHandler PDF_MouseUp
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				PDF_MouseUpEvent = (PDFControl.PDF_MouseUpEventHandler)Delegate.Combine(PDF_MouseUpEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				PDF_MouseUpEvent = (PDFControl.PDF_MouseUpEventHandler)Delegate.Remove(PDF_MouseUpEvent, value);
			}
		}

		public event PDFControl.PDF_DoubeClickOnEmptyDocEventHandler PDF_DoubeClickOnEmptyDoc
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				PDF_DoubeClickOnEmptyDocEvent = (PDFControl.PDF_DoubeClickOnEmptyDocEventHandler)Delegate.Combine(PDF_DoubeClickOnEmptyDocEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				PDF_DoubeClickOnEmptyDocEvent = (PDFControl.PDF_DoubeClickOnEmptyDocEventHandler)Delegate.Remove(PDF_DoubeClickOnEmptyDocEvent, value);
			}
		}

		public event PDFControl.Set_AdornmentCursorEventHandler Set_AdornmentCursor
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				Set_AdornmentCursorEvent = (PDFControl.Set_AdornmentCursorEventHandler)Delegate.Combine(Set_AdornmentCursorEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				Set_AdornmentCursorEvent = (PDFControl.Set_AdornmentCursorEventHandler)Delegate.Remove(Set_AdornmentCursorEvent, value);
			}
		}

		public event PDFControl.MouseInEventHandler MouseIn
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				MouseInEvent = (PDFControl.MouseInEventHandler)Delegate.Combine(MouseInEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				MouseInEvent = (PDFControl.MouseInEventHandler)Delegate.Remove(MouseInEvent, value);
			}
		}

		public event PDFControl.MouseInBoxEventHandler MouseInBox
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				MouseInBoxEvent = (PDFControl.MouseInBoxEventHandler)Delegate.Combine(MouseInBoxEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				MouseInBoxEvent = (PDFControl.MouseInBoxEventHandler)Delegate.Remove(MouseInBoxEvent, value);
			}
		}

		public event PDFControl.DocumentIsEncryptedEventHandler DocumentIsEncrypted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DocumentIsEncryptedEvent = (PDFControl.DocumentIsEncryptedEventHandler)Delegate.Combine(DocumentIsEncryptedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DocumentIsEncryptedEvent = (PDFControl.DocumentIsEncryptedEventHandler)Delegate.Remove(DocumentIsEncryptedEvent, value);
			}
		}

		public event PDFControl.Open_PassEventHandler Open_Pass
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				Open_PassEvent = (PDFControl.Open_PassEventHandler)Delegate.Combine(Open_PassEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				Open_PassEvent = (PDFControl.Open_PassEventHandler)Delegate.Remove(Open_PassEvent, value);
			}
		}

		public event PDFControl.DocumentIsNotEncryptedEventHandler DocumentIsNotEncrypted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DocumentIsNotEncryptedEvent = (PDFControl.DocumentIsNotEncryptedEventHandler)Delegate.Combine(DocumentIsNotEncryptedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DocumentIsNotEncryptedEvent = (PDFControl.DocumentIsNotEncryptedEventHandler)Delegate.Remove(DocumentIsNotEncryptedEvent, value);
			}
		}

		public event PDFControl.PageChangedEventHandler PageChanged
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				PageChangedEvent = (PDFControl.PageChangedEventHandler)Delegate.Combine(PageChangedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				PageChangedEvent = (PDFControl.PageChangedEventHandler)Delegate.Remove(PageChangedEvent, value);
			}
		}

		public event PDFControl.FileDroppedEventHandler FileDropped
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				FileDroppedEvent = (PDFControl.FileDroppedEventHandler)Delegate.Combine(FileDroppedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				FileDroppedEvent = (PDFControl.FileDroppedEventHandler)Delegate.Remove(FileDroppedEvent, value);
			}
		}

		public event PDFControl.Selravio_HighestLicenseCountEventHandler Selravio_HighestLicenseCount
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				Selravio_HighestLicenseCountEvent = (PDFControl.Selravio_HighestLicenseCountEventHandler)Delegate.Combine(Selravio_HighestLicenseCountEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				Selravio_HighestLicenseCountEvent = (PDFControl.Selravio_HighestLicenseCountEventHandler)Delegate.Remove(Selravio_HighestLicenseCountEvent, value);
			}
		}

		public event PDFControl.TriggerEventsEventHandler TriggerEvents
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				TriggerEventsEvent = (PDFControl.TriggerEventsEventHandler)Delegate.Combine(TriggerEventsEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				TriggerEventsEvent = (PDFControl.TriggerEventsEventHandler)Delegate.Remove(TriggerEventsEvent, value);
			}
		}

		/// <summary>
		/// Shell drag-and-drop API: DragAcceptFiles registers a window for dropped files,
		/// DragQueryFile copies the name of one dropped file into the buffer, and DragFinish
		/// releases the drop handle.
		/// </summary>
		[DllImport("shell32.dll", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		private static extern long DragAcceptFiles([In] IntPtr hwnd, [In][MarshalAs(UnmanagedType.Bool)] bool accept);

		[DllImport("shell32.dll", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		private static extern int DragQueryFile([In] IntPtr hdrop, [In] int ifile, [In][Out] StringBuilder fname, [In] int fnsize);

		[DllImport("shell32.dll", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		private static extern void DragFinish([In] IntPtr hdrop);

		/// <summary>
		/// Disposes the designer components only when called with disposing true, and runs the base
		/// implementation even if that throws.
		/// </summary>
		[DebuggerNonUserCode]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && this.components != null)
				{
					this.components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		/// <summary>
		/// Lays out a 436 by 350 control: the panel fills a 419 by 333 area at the top left and
		/// stretches with it, the horizontal bar sits below and the vertical bar to the right, each
		/// 17 pixels thick. Assigning through the properties rather than the fields is what
		/// attaches the handlers. The 50 ms timer interval is replaced before each use.
		/// </summary>
		[DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.components = new Container();
			this.Panel1 = new Panel();
			this.HScrollBar1 = new HScrollBar();
			this.VScrollBar1 = new VScrollBar();
			this.RightDoubleClickTimer = new Timer(this.components);
			base.SuspendLayout();
			this.Panel1.AllowDrop = true;
			this.Panel1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.Panel1.BackColor = Color.White;
			this.Panel1.BackgroundImageLayout = ImageLayout.None;
			this.Panel1.Location = new Point(0, 0);
			this.Panel1.Name = "Panel1";
			this.Panel1.Size = new Size(419, 333);
			this.Panel1.TabIndex = 0;
			this.HScrollBar1.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.HScrollBar1.Location = new Point(0, 335);
			this.HScrollBar1.Name = "HScrollBar1";
			this.HScrollBar1.Size = new Size(419, 17);
			this.HScrollBar1.TabIndex = 1;
			this.VScrollBar1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Right;
			this.VScrollBar1.Location = new Point(419, 0);
			this.VScrollBar1.Name = "VScrollBar1";
			this.VScrollBar1.Size = new Size(17, 335);
			this.VScrollBar1.TabIndex = 2;
			this.RightDoubleClickTimer.Interval = 50;
			this.AutoScaleDimensions = new SizeF(6f, 13f);
			this.AutoScaleMode = AutoScaleMode.Font;
			base.AllowDrop = true;
			this.BackColor = Color.White;
			base.Controls.Add(this.VScrollBar1);
			base.Controls.Add(this.HScrollBar1);
			base.Controls.Add(this.Panel1);
			base.Name = "PDFControl";
			base.Size = new Size(436, 350);
			base.ResumeLayout(false);
		}

		/// <summary>
		/// Same value as PDFFile.
		/// </summary>
		public string CurrentFile
		{
			get
			{
				return this.PDFPath;
			}
		}

		public string PDFFile
		{
			get
			{
				return this.PDFPath;
			}
		}

		/// <summary>
		/// Returns the pdf object's page count, or 0 if the VB Err object reports an error
		/// afterward. Err is cleared so a stale error does not affect later checks.
		/// </summary>
		public int Pages
		{
			get
			{
				int pages = 0;
				pages = this.pdf.Pages;
				if (Information.Err().Number != 0)
				{
					pages = 0;
				}
				Information.Err().Clear();
				return pages;
			}
		}

		/// <summary>
		/// Gives the panel input focus whenever it is clicked.
		/// </summary>
		private void Panel1_Click(object sender, EventArgs e)
		{
			checked
			{
				this.Panel1.Focus();
			}
		}

		/// <summary>
		/// Handles a release on the panel in three stages. A left release with a document loaded
		/// may finish the selection rectangle. A right release inside an existing rectangle raises
		/// MouseInBox. Otherwise, unless locked or already handled, the release schedules the
		/// delayed PDF_MouseUp and, for a mostly vertical drag, scrolls by the dragged distance.
		/// </summary>
		private void Panel1_MouseUp(object sender, MouseEventArgs e)
		{
			long LastY = 0L;
			double LastYAsPerCent = 0;
			int LastYReal = 0;
			bool SomethingHappenedAlready = false;
			int horizontalDrift = -1;

			try
			{
				// Local that shadows the Panel1 property; both name the same panel.
				Panel Panel1 = this.Panel1;
				if (e.Button == MouseButtons.Left && (Operators.CompareString(this.PDFPath, "", false) != 0))
				{
					// Completes a rectangle only if none exists, a start point was recorded and
					// the pointer moved more than 5 pixels on both axes. Releasing left of or
					// above the start moves the origin to the release point. Example: start
					// (100,80), release (40,200) gives width 60 and height 120, and X becomes 40,
					// so the rectangle is (40,80,60,120).
					if (!this.RectExists && (((double)this.DragRect.X > 0d) | ((double)this.DragRect.Y > 0)) && (Math.Abs(e.X - this.DragRect.X) > 5) && (Math.Abs(e.Y - this.DragRect.Y) > 5))
					{
						this.DragRect.Width = Math.Abs(e.X - this.DragRect.X);
						this.DragRect.Height = Math.Abs(e.Y - this.DragRect.Y);
						if (e.X - this.DragRect.X < (double)0)
						{
							this.DragRect.X = e.X;
						}
						if (e.Y - this.DragRect.Y < (double)0)
						{
							this.DragRect.Y = e.Y;
						}
						if ((!this.DragRect.Height.Equals(0f)) && (!this.DragRect.Width.Equals(0f)))
						{
							this.RectExists = true;
							SomethingHappenedAlready = true;
						}
					}
					// Any left release ends moving or resizing of the rectangle.
					this.RectDragging = false;
					this.RectResizing = false;
					// Marks the release as handled so no drag-scroll follows, and repaints so the
					// rectangle shows.
					if (this.RectExists)
					{
						SomethingHappenedAlready = true;
						this.Invalidate();
						this.Panel1.Refresh();
					}
				}
				if (e.Button == MouseButtons.Right && this.RectExists)
				{
					SomethingHappenedAlready = true;
					// Adds Panel1.Top to move the y coordinate from panel space into this
					// control's space; Top is set to minus the vertical scroll value. Example: y
					// 120 with Top -400 gives -280.
					Point p = new Point(e.Location.X, checked(e.Location.Y + Panel1.Top));
					PDFControl.MouseInBoxEventHandler MouseInBoxEvent = this.MouseInBoxEvent;
					if (MouseInBoxEvent != null)
					{
						MouseInBoxEvent(p, this.DragRect);
					}
				}
				// Drag-scrolling is skipped when another run holds Vlock, when this release
				// already completed or hit a rectangle, or when the mouse is inside the rectangle.
				// The & operators evaluate every operand.
				bool dragScrollAllowed = !Operators.CompareString(this.Vlock, "true", false).Equals(0) & !SomethingHappenedAlready & !this.MouseInRect;
				if (dragScrollAllowed)
				{
					// Holds the lock for the rest of this block; it is released at the end and in
					// the catch.
					this.Vlock = "true";

					// Stores the event data and starts the timer so PDF_MouseUp is raised once
					// after the double-click span, not at once.
					if (!Operators.CompareString(this.RightButtonPos, "wasdouble", false).Equals(0))
					{
						this.tsender = RuntimeHelpers.GetObjectValue(sender);
						this.te = e;
						this.RightDoubleClickTimer.Interval = checked(this.DoubleClickSpeed + 50);
						this.RightDoubleClickTimer.Enabled = true;
					}
					this.RightButtonPos = "";

					// Absolute sideways movement since the drag started.
					horizontalDrift = checked(this.StartXMove - e.X);
					if (horizontalDrift < 0)
					horizontalDrift = checked(horizontalDrift * -1);
				
					// Only a drag that started at positive coordinates and drifted fewer than 30
					// pixels sideways counts as a vertical drag-scroll.
					if ((this.StartYMove > 0) && (this.StartXMove > 0) && (horizontalDrift < 30))
					{
						// Positive when the pointer moved up, which moves the view further down
						// the document.
						LastY = checked((long)this.StartYMove - e.Y);
						this.StartYMove = 0;
						if (((LastY > 3) | (LastY < 3)))
						{
							// Turns the drag distance into a fraction of the panel height and
							// scales it to the scroll range. Example: a 200-pixel upward drag on a
							// 1000-pixel panel gives 0.2; with Value 1000 and Maximum 5000 the
							// target is 1000 + 1000 = 2000.
							LastYAsPerCent = (double)LastY / (double)Panel1.Height;
							LastYReal = checked(this.VScrollBar1.Value + (int)Math.Round((double)this.VScrollBar1.Maximum * LastYAsPerCent));
							// Clamps the target to the bar's range, because assigning an
							// out-of-range Value throws ArgumentOutOfRangeException.
							if (LastYReal > this.VScrollBar1.Maximum)
							{
								LastYReal = this.VScrollBar1.Maximum;
							}
							if (LastYReal < this.VScrollBar1.Minimum)
							{
								LastYReal = this.VScrollBar1.Minimum;
							}
							// Assigning Value also raises ValueChanged, which runs
							// VScrollBar1_Scroll while Vlock is still held.
							this.VScrollBar1.Value = LastYReal;
							// Shifts the panel up by the scroll value to show the scrolled part of
							// the page.
							Panel1.Top = checked(-this.VScrollBar1.Value);
							this.Current_Page = this.HScrollBar1.Value;
							// Calls NewPage with the current page and page count only when a page
							// is selected, the document has pages and a path is set.
							if ((this.HScrollBar1.Value > 0) && (this.pdf.Pages > 0) && (Operators.CompareString(this.PDFPath, "", false) != 0))
							{
								this.NewPage(this.HScrollBar1.Value, this.pdf.Pages);
							}
						}
					}

					this.Vlock = "";
				}
			}
			catch (Exception ex)
			{
				// Releases the lock so a failure does not block later drag-scrolls; the exception
				// is recorded and cleared, not rethrown.
				this.Vlock = "";
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			// Clears the VB Err object so this handler leaves no error state behind.
			Information.Err().Clear();
		}

		/// <summary>
		/// Prepares the drawing objects, a background brush and the solid and dashed pens, before
		/// CalcAdornments runs. It then turns on double-buffered user painting to reduce flicker.
		/// </summary>
		private void PDFControl_Load(object sender, EventArgs e)
		{
			this.BackBrush = new SolidBrush(this.BackColor);
			this.LinePen[0] = new Pen(this.ForeColor);
			this.LinePen[1] = new Pen(this.ForeColor);
			float[] dashPattern = new float[2];
			dashPattern[0] = 5f;
			// The dashed pen draws 5 units and then leaves a 3-unit gap.
			dashPattern[1] = 3f;
			this.LinePen[1].DashPattern = dashPattern;
			this.CalcAdornments();
			this.SetStyle(ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
		}

		/// <summary>
		/// Updates the current page from the horizontal bar and reports it with the page count
		/// through PageOF; Pages returns 0 if reading the count fails.
		/// </summary>
		private void HScrollBar1_ValueChanged(object sender, EventArgs e)
		{
			try
			{
				checked
				{
                    this.Current_Page = HScrollBar1.Value;
					PDFControl.PageOFEventHandler PageOFEvent = this.PageOFEvent;
					if (PageOFEvent != null)
					{
						PageOFEvent(HScrollBar1.Value, this.Pages);
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Forwards a file-name change only when the new name differs from PDFPath ignoring case.
		/// GotNewFileName is raised before PDFPath is updated, so handlers that read CurrentFile
		/// still see the old path.
		/// </summary>
		private void pdf_GotNewFileName(string TheNewFileName)
		{
			try
			{
				if (Operators.CompareString(Strings.LCase(TheNewFileName), Strings.LCase(this.PDFPath), false) != 0)
				{
					PDFControl.GotNewFileNameEventHandler GotNewFileNameEvent = this.GotNewFileNameEvent;
					if (GotNewFileNameEvent != null)
					{
						GotNewFileNameEvent(TheNewFileName);
					}
					this.PDFPath = TheNewFileName;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Disables itself first so each start yields one PDF_MouseUp, then replays the stored
		/// sender and arguments.
		/// </summary>
		private void RightDoubleClickTimer_Tick(object sender, EventArgs e)
		{
			this.RightDoubleClickTimer.Enabled = false;
			PDFControl.PDF_MouseUpEventHandler PDF_MouseUpEvent = this.PDF_MouseUpEvent;
			if (PDF_MouseUpEvent != null)
			{
				// The cast holds because te is only assigned from the MouseEventArgs of
				// Panel1_MouseUp.
				PDF_MouseUpEvent(RuntimeHelpers.GetObjectValue(this.tsender), (MouseEventArgs)this.te);
			}
		}

		/// <summary>
		/// Width and height are read from the panel's BackgroundImage, not from the panel, so they
		/// depend on an image being assigned.
		/// </summary>
		public double PanelWidth
		{
			get
			{
				return (double)this.Panel1.BackgroundImage.Width;
			}
		}

		public double PanelHeight
		{
			get
			{
				return (double)this.Panel1.BackgroundImage.Height;
			}
		}

		public int BookMarkCount
		{
			get
			{
				return this.pdf.BookMarkCount;
			}
		}

		/// <summary>
		/// Forwards the password through Open_Pass only when it is non-empty.
		/// </summary>
		private void pdf_OpenPass(string thePass)
		{
			if (Operators.CompareString(thePass, "", false) != 0)
			{
				PDFControl.Open_PassEventHandler Open_PassEvent = this.Open_PassEvent;
				if (Open_PassEvent != null)
				{
					Open_PassEvent(thePass);
				}
			}
		}

		/// <summary>
		/// Takes the RichTextBox from LastBox and passes it by reference, with a null byte array,
		/// to pdf.RenderRTF2PDF. The array is not read afterward.
		/// </summary>
		public void RenderRTF2PDF()
		{
			byte[] renderings = null;
			RichTextBox richTextBox = this.LastBox.RetrieveRTB;
			this.pdf.RenderRTF2PDF(ref richTextBox, ref renderings, 96, false, 1f);
		}

		/// <summary>
		/// Passes through the pdf object's WorkingObject.
		/// </summary>
		public object WorkingObject
		{
			
				get { return pdf.WorkingObject; }
		}
		/// <summary>
		/// Signatures of the public events. FileDroppedEventHandler takes MySelf by reference, so a
		/// handler can replace the object passed by whoever raises it.
		/// </summary>
		public delegate void Selravio_HighestLicenseCountEventHandler(int theLicenseCount);
		public delegate void DocumentIsEncryptedEventHandler();
		public delegate void DocumentIsNotEncryptedEventHandler();
		public delegate void FileDroppedEventHandler(string File, ref object MySelf);
		public delegate void GotNewFileNameEventHandler(string TheNewFileName);
		public delegate void MouseInBoxEventHandler(Point Posi, RectangleF Box);
		public delegate void MouseInEventHandler();
		public delegate void Open_PassEventHandler(string thePass);
		public delegate void PDF_DoubeClickOnEmptyDocEventHandler(object sender, MouseEventArgs e);
		public delegate void PDF_MouseUpEventHandler(object sender, MouseEventArgs e);
		public delegate void PageChangedEventHandler();
		public delegate void PageOFEventHandler(int CurrentPage, int AllPages);
		public delegate void PageRenderedEventHandler(int CurrentPage, int AllPages);
		public delegate void Set_AdornmentCursorEventHandler(int c_Type);
		public delegate void TriggerEventsEventHandler();
    }
}
