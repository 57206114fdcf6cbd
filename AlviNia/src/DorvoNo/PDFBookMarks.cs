/*
 * A Windows Forms user control that shows a tree of myTreeNode items, each carrying an ID, a page
 * number and a web link, in a borderless TreeView that fills the control and uses a two-image
 * list. Assigning PDFObject stores the object and calls CreateBookmarks. The TreeView1 property
 * setter attaches the control's MouseUp, MouseHover and AfterSelect handlers to whichever tree it
 * holds. The control raises its own AfterSelect, RightMouseUP and Mouse_Hover events, and the
 * first two hand subscribers a myTreeNode. Callers read top-level nodes through the indexer and
 * pick a node through Select_Node.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace DorvoNo
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class PDFBookMarks : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Component overrides dispose to clean up the component list.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // The designer container owns ImageList24, so disposing it also releases the image
                // list.
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                // Running this in finally means the base control is still disposed even if
                // disposing the container throws.
                base.Dispose(disposing);
            }
        }

        [AccessedThroughProperty("ImageList24")]
        private System.Windows.Forms.ImageList _ImageList24;
        internal virtual System.Windows.Forms.ImageList ImageList24
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _ImageList24;
            }
            [System.Diagnostics.DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _ImageList24 = value;
            }
        }

        [AccessedThroughProperty("TreeView1")]
        private System.Windows.Forms.TreeView _TreeView1;
        internal virtual System.Windows.Forms.TreeView TreeView1
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _TreeView1;
            }
            [System.Diagnostics.DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // These are fresh delegates on each set, but removal still works because delegates
                // compare equal when their target and method match.
                MouseEventHandler mouseUpHandler = new MouseEventHandler(this.TreeView1_MouseUp);
                EventHandler mouseHoverHandler = new EventHandler(this.TreeView1_MouseHover);
                TreeViewEventHandler afterSelectHandler = new TreeViewEventHandler(this.TreeView1_AfterSelect);
                // Detaching from the old tree first stops a replaced TreeView from still calling
                // into this control.
                if (_TreeView1 != null)
                {
                    _TreeView1.MouseUp -= mouseUpHandler;
                    _TreeView1.MouseHover -= mouseHoverHandler;
                    _TreeView1.AfterSelect -= afterSelectHandler;
                }
                _TreeView1 = value;
                if (_TreeView1 != null)
                {
                    _TreeView1.MouseUp += mouseUpHandler;
                    _TreeView1.MouseHover += mouseHoverHandler;
                    _TreeView1.AfterSelect += afterSelectHandler;
                }
            }
        }

        //Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.
        //Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PDFBookMarks));
            this.ImageList24 = new System.Windows.Forms.ImageList(this.components);
            this.TreeView1 = new System.Windows.Forms.TreeView();
            this.SuspendLayout();

            // ImageList24
            this.ImageList24.ImageStream = (System.Windows.Forms.ImageListStreamer)resources.GetObject("ImageList24.ImageStream");
            this.ImageList24.TransparentColor = System.Drawing.Color.Transparent;
            this.ImageList24.Images.SetKeyName(0, "bookmark_site.bmp");
            this.ImageList24.Images.SetKeyName(1, "bookmark.bmp");

            // TreeView1
            this.TreeView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.TreeView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TreeView1.FullRowSelect = true;
            this.TreeView1.HideSelection = false;
            this.TreeView1.ImageIndex = 0;
            this.TreeView1.ImageList = this.ImageList24;
            this.TreeView1.ItemHeight = 17;
            this.TreeView1.Location = new System.Drawing.Point(0, 0);
            this.TreeView1.Margin = new System.Windows.Forms.Padding(0);
            this.TreeView1.Name = "TreeView1";
            this.TreeView1.SelectedImageIndex = 1;
            this.TreeView1.Size = new System.Drawing.Size(300, 300);
            this.TreeView1.StateImageList = this.ImageList24;
            this.TreeView1.TabIndex = 0;

            // PDFBookMarks
            this.AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.TreeView1);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "PDFBookMarks";
            this.Size = new System.Drawing.Size(300, 300);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Held as a plain object and only assigned through the write-only PDFObject property.
        /// </summary>
        private object PDF = null;

        /// <summary>
        /// Backing delegate for the AfterSelect event. The Synchronized add and remove accessors
        /// lock on this instance, so concurrent subscriptions cannot lose a handler.
        /// </summary>
        private AfterSelectEventHandler AfterSelectEvent;
        public delegate void AfterSelectEventHandler(object sender, System.Windows.Forms.TreeViewEventArgs e, myTreeNode MyNode);
        public event AfterSelectEventHandler AfterSelect
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                AfterSelectEvent = (AfterSelectEventHandler)Delegate.Combine(AfterSelectEvent, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                AfterSelectEvent = (AfterSelectEventHandler)Delegate.Remove(AfterSelectEvent, value);
            }
        }

        /// <summary>
        /// Backing delegate for RightMouseUP. Its handler signature also passes the myTreeNode
        /// involved.
        /// </summary>
        private RightMouseUPEventHandler RightMouseUPEvent;
        public delegate void RightMouseUPEventHandler(object sender, System.Windows.Forms.MouseEventArgs e, myTreeNode MyNode);
        public event RightMouseUPEventHandler RightMouseUP
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                RightMouseUPEvent = (RightMouseUPEventHandler)Delegate.Combine(RightMouseUPEvent, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                RightMouseUPEvent = (RightMouseUPEventHandler)Delegate.Remove(RightMouseUPEvent, value);
            }
        }

        /// <summary>
        /// Backing delegate for Mouse_Hover. Unlike the other two events, it carries no node.
        /// </summary>
        private Mouse_HoverEventHandler Mouse_HoverEvent;
        public delegate void Mouse_HoverEventHandler(object sender, System.EventArgs e);
        public event Mouse_HoverEventHandler Mouse_Hover
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                Mouse_HoverEvent = (Mouse_HoverEventHandler)Delegate.Combine(Mouse_HoverEvent, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                Mouse_HoverEvent = (Mouse_HoverEventHandler)Delegate.Remove(Mouse_HoverEvent, value);
            }
        }

        /// <summary>
        /// Starts at 0 and is exposed read-only through PDFBookmarks.
        /// </summary>
        private int Bookmarks = 0;
        public int PDFBookmarks
        {
            get
            {
                return Bookmarks;
            }
        }

        private bool TreeView1_AfterSelectLock = false;

        public PDFBookMarks()
        {
            InitializeComponent();

            // Double buffering combined with painting only in WM_PAINT reduces flicker when the
            // tree redraws.
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
        }

        [IndexerName("myNode")]
        public myTreeNode this[int Index]
        {
            get
            {
                // default(myTreeNode) is null, so null is also the fallback value.
                object ReturnValue = default(myTreeNode);

                try
                {
                    // Only root nodes are reachable here, so index 0 is the first top-level node
                    // and children are not counted.
                    ReturnValue = (myTreeNode)TreeView1.Nodes[Index];
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    // An index out of range, such as -1 or Nodes.Count, or a root that is not a
                    // myTreeNode, yields null instead of throwing.
                    ReturnValue = null;
                    ProjectData.ClearProjectError();
                }

                return (myTreeNode)ReturnValue;
            }
        }

        /// <summary>
        /// Write-only. Every assignment, even of the same object, stores it and calls
        /// CreateBookmarks again.
        /// </summary>
        public Object PDFObject
        {
            set
            {
                PDF = value;
                CreateBookmarks();
            }
        }

        public myTreeNode Select_Node
        {
            set
            {
                // Setting SelectedNode makes the TreeView raise AfterSelect, which is wired to
                // TreeView1_AfterSelect. Assigning null clears the selection.
                TreeView1.BringToFront();
                TreeView1.Focus();
                TreeView1.SelectedNode = value;
                TreeView1.BringToFront();
                TreeView1.Focus();
            }
        }
    }

    /// <summary>
    /// A TreeNode that carries three extra values: an ID, a page number and a web link. Each value
    /// has a plain get and set accessor with no checks.
    /// </summary>
    public class myTreeNode : TreeNode
    {
        int PDF_ID;
        int PDF_Page;
        String Web_link;

        public string WebLink
        {
            get
            {
                return Web_link;
            }
            set
            {
                Web_link = value;
            }
        }

        public int Page
        {
            get
            {
                return PDF_Page;
            }
            set
            {
                PDF_Page = value;
            }
        }

        public int ID
        {
            get
            {
                return PDF_ID;
            }
            set
            {
                PDF_ID = value;
            }
        }
    }
}
