/*
 * Draws ListViewControl as an Android ScrollView holding a two-column GridLayout, one row per
 * item: a checkbox in column 0 and a text view in column 1. OnElementChanged builds the views and
 * subscribes to the element's AddItemEvent, ClearItemEvent and GetItemCountEvent; those three
 * events are how the renderer receives work. AddItem reads the element's current Value, ItemTag
 * and style, then appends a row. It wires clicks and check changes back to ProcessItemClick and
 * ProcessItemCheck with that tag. ClearItem swaps in fresh views, ItemCount reports the row count,
 * and Java exceptions in setup and adding go to ErrorReportService.
 */
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Widget;
using ErrorReport.Droid;
using System;
using TheGrandGrimoire.ListViewEx;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(ListViewControl), typeof(ListViewEx.Droid.ListViewControlRenderer))]
namespace ListViewEx.Droid
{
    public class ListViewControlRenderer : ViewRenderer<ListViewControl, ScrollView>
    {
        /// <summary>
        /// The grid's RowCount is the number of items added since the last clear. It must be built
        /// in OnElementChanged before any of the event handlers run.
        /// </summary>
        private GridLayout mgrdContent;
        private ScrollView mscvScroll;
        /// <summary>
        /// Cached text and highlight colour. It stays all-zero until the first AddItem parses
        /// ForeColor.
        /// </summary>
        private Color mclrForeColor;

        /// <summary>
        /// Column 0, span 1, for checkboxes; the next line gives column 1, span 1, for texts. Every
        /// row shares both specs.
        /// </summary>
        private GridLayout.Spec mcsCol1 = GridLayout.InvokeSpec(0, 1);
        private GridLayout.Spec mcsCol2 = GridLayout.InvokeSpec(1, 1);
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();
        private Context mctxContext = Android.App.Application.Context;

        public ListViewControlRenderer(Context context) : base(context)
        {
            // Child element packaging is off; this renderer supplies its own native views.
            AutoPackage = false;
        }

        /// <summary>
        /// The sender must be the ListViewControl, because it supplies the width and height
        /// requests for the new grid.
        /// </summary>
        public void ClearItem(object sender, object e)
        {
            ListViewControl ctlCurrent = (ListViewControl)sender;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This sets up a new gridlayout & scrollview 
            /// with the appropriated height & width.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            if (mgrdContent.RowCount == 0)
            {
                // An empty grid is left as it is.
                return;
            }

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// Reinitialize the gridlayout & scroll. Without 
            /// disposing.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            mscvScroll = new ScrollView(mctxContext);
            // The new grid starts at RowCount 0, so the next AddItem goes into row 0. The cached
            // foreground colour is not reset and carries over.
            mgrdContent = new GridLayout(mctxContext) { ColumnCount = 2, RowCount = 0, Visibility = Android.Views.ViewStates.Visible };
            mscvScroll.AddView(mgrdContent);
            // The new ScrollView replaces the old one as the renderer's native control; its
            // minimum size is then applied.
            SetNativeControl(mscvScroll);
            mgrdContent.SetMinimumWidth((int)ctlCurrent.WidthRequest);
            mgrdContent.SetMinimumHeight((int)ctlCurrent.HeightRequest);
        }

        /// <summary>
        /// The sender must be the ListViewControl, whose Value, ItemTag, CheckBoxVisible,
        /// ForeColor, FontSize and FontBold are read at the moment the event is raised.
        /// </summary>
        public void AddItem(object sender, object e)
        {
            ListViewControl ctlCurrent = (ListViewControl)sender;
            CheckBox chkBox = new CheckBox(mctxContext);
            TextView txbView = new TextView(mctxContext);
            TextView txbOrder = new TextView(mctxContext);
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This adds an item & event handlers to 
            /// a listview control & does error handling.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // Invisible rather than Gone, so column 0 keeps its width and the texts stay
                // aligned.
                if (ctlCurrent.CheckBoxVisible == false)
                {
                    chkBox.Visibility = Android.Views.ViewStates.Invisible;
                }
                // An all-zero colour means ForeColor has not been parsed yet. After the first
                // parse, later ForeColor changes are not picked up. A ForeColor of "#00000000"
                // parses back to zero, so it is parsed again on each call.
                if (mclrForeColor.A == 0 && mclrForeColor.B == 0 && mclrForeColor.G == 0 && mclrForeColor.R == 0)
                {
                    mclrForeColor = GetSolidColorBrush(ctlCurrent.ForeColor);
                }
                chkBox.SetHighlightColor(mclrForeColor);
                // Both views carry the same ItemTag, so a click and a check on the same row report
                // the same item.
                chkBox.Tag = ctlCurrent.ItemTag;
                txbOrder.Text = mgrdContent.RowCount.ToString("0000");
                txbView.Text = ctlCurrent.Value;
                txbView.Tag = ctlCurrent.ItemTag;
                txbView.SetTextColor(mclrForeColor);
                // The TextSize property is in scaled pixels, so FontSize follows the user's
                // font-size setting.
                txbView.TextSize = (float)ctlCurrent.FontSize;
                if (ctlCurrent.FontBold)
                {
                    txbView.SetTypeface(null, Android.Graphics.TypefaceStyle.Bold);
                }

                /// * * * * * * * * * * * * * * * * * * * * * * * * * 
                /// 
                /// Add event handlers for the item.
                /// 
                /// * * * * * * * * * * * * * * * * * * * * * * * * * 

                EventHandler txbView_Click = (osender, oe) =>
                {
                    // The handlers capture ctlCurrent, so each row reports to the control that
                    // raised AddItem.
                    TextView otxbCurrent = (TextView)osender;
                    ctlCurrent.ProcessItemClick(otxbCurrent.Tag);
                };
                EventHandler<CompoundButton.CheckedChangeEventArgs> chkBox_CheckedChanged = (osender, oe) =>
                {
                    CheckBox ochkCurrent = (CheckBox)osender;
                    // The new checked state goes out together with the row's tag.
                    ctlCurrent.ProcessItemCheck(ochkCurrent.Checked, ochkCurrent.Tag);
                };
                txbView.Click += txbView_Click;
                chkBox.CheckedChange += chkBox_CheckedChanged;

                /// * * * * * * * * * * * * * * * * * * * * * * * * * 
                /// 
                /// Adds a row & then adds the item 
                /// to the view.
                /// 
                /// * * * * * * * * * * * * * * * * * * * * * * * * * 

                mgrdContent.RowCount += 1;
                // RowCount was raised by one just above, so the pair lands in the new last row.
                // For example, with three items RowCount becomes 4 and the row spec starts at 3.
                AddGridItemNew(mgrdContent, chkBox, txbView, mcsCol1, mcsCol2);
            }
            catch (Java.Lang.Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: ListViewControlRenderer.cs\n";
                sError += "Routine: AddItem";
                mersError.UploadError(sError);
            }
        }

        /// <summary>
        /// The caller must already have counted the new row in RowCount. A Java exception while
        /// placing the row is swallowed, so that item is simply missing.
        /// </summary>
        public void AddGridItemNew(GridLayout grdCurrent, CheckBox chkCurrent, TextView txbDescription, GridLayout.Spec csCol1, GridLayout.Spec csCol2)
        {
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This adds an item into the last row of
            /// the gridlayout.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // The row spec starts at RowCount - 1 and spans one row.
                GridLayout.Spec csRow = GridLayout.InvokeSpec(grdCurrent.RowCount - 1, 1);
                GridLayout.LayoutParams glCheckBox = new GridLayout.LayoutParams(csRow, csCol1);
                GridLayout.LayoutParams glText = new GridLayout.LayoutParams(csRow, csCol2);
                grdCurrent.AddView(chkCurrent, glCheckBox);
                grdCurrent.AddView(txbDescription, glText);
                Xamarin.Forms.Device.BeginInvokeOnMainThread(() =>
                {
                });
            }
            catch (Java.Lang.Exception)
            {
                // A row that cannot be placed is left out.
            }
        }

        /// <summary>
        /// Parses an eight-digit AARRGGBB string, with or without '#'. For example, "#FF336699"
        /// gives alpha 255, red 51, green 102 and blue 153.
        /// </summary>
        private Color GetSolidColorBrush(string sHex)
        {
            sHex = sHex.Replace("#", string.Empty);
            // Fewer than eight hex digits after removing '#' make Substring throw.
            byte alpha = (byte)(Convert.ToUInt32(sHex.Substring(0, 2), 16));
            byte red = (byte)(Convert.ToUInt32(sHex.Substring(2, 2), 16));
            byte green = (byte)(Convert.ToUInt32(sHex.Substring(4, 2), 16));
            byte blue = (byte)(Convert.ToUInt32(sHex.Substring(6, 2), 16));
            return new Android.Graphics.Color(red, green, blue, alpha);
        }

        /// <summary>
        /// Sets the element's ItemCount to the grid's row count, which equals the items added since
        /// the last clear.
        /// </summary>
        public void ItemCount(object sender, object e)
        {
            ListViewControl ctlCurrent = (ListViewControl)sender;
            ctlCurrent.ItemCount = mgrdContent.RowCount;
        }

        /// <summary>
        /// Creates the views only on first attach, when OldElement is null.
        /// </summary>
        protected override void OnElementChanged(ElementChangedEventArgs<ListViewControl> e)
        {
            base.OnElementChanged(e);
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This initializes the control & supplies the proper
            /// height & width & error handling.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 


            try
            {
                // The handlers are subscribed only here. A later element change neither subscribes
                // the new element nor unsubscribes the old one.
                if (e.OldElement == null)
                {
                    ListViewControl ctlCurrent = Element;
                    ctlCurrent.AddItemEvent += new EventHandler(AddItem);
                    ctlCurrent.ClearItemEvent += new EventHandler(ClearItem);
                    ctlCurrent.GetItemCountEvent += new EventHandler(ItemCount);

                    /// * * * * * * * * * * * * * * * * * * * * * * * * * 
                    /// 
                    /// Initializes the control.
                    /// 
                    /// * * * * * * * * * * * * * * * * * * * * * * * * * 

                    mscvScroll = new ScrollView(mctxContext);
                    // RowCount 0 makes the first AddItem place its pair in row 0.
                    mgrdContent = new GridLayout(mctxContext) { ColumnCount = 2, RowCount = 0, Visibility = Android.Views.ViewStates.Visible };
                    mgrdContent.SetMinimumWidth((int)ctlCurrent.WidthRequest);
                    mgrdContent.SetMinimumHeight((int)ctlCurrent.HeightRequest);
                    mscvScroll.AddView(mgrdContent);
                    SetNativeControl(mscvScroll);
                }
            }
            catch (Java.Lang.Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: ListViewControlRenderer.cs\n";
                sError += "Routine: OnElementChanged";
                mersError.UploadError(sError);
            }
        }
    }

    /// <summary>
    /// A background task that does all of its grid work in its constructor. DoInBackground does
    /// nothing and returns null.
    /// </summary>
    [Obsolete]
    public class AddGridItem : AsyncTask
    {
        /// <summary>
        /// Unlike AddGridItemNew, this raises RowCount itself before placing the pair in the new
        /// last row.
        /// </summary>
        public AddGridItem(GridLayout grdCurrent, CheckBox chkCurrent, TextView txbCurrent, GridLayout.Spec csCol1, GridLayout.Spec csCol2)
        {
            grdCurrent.RowCount += 1;
            GridLayout.Spec csRow = GridLayout.InvokeSpec(grdCurrent.RowCount - 1, 1);
            GridLayout.LayoutParams glCheckBox = new GridLayout.LayoutParams(csRow, csCol1);
            GridLayout.LayoutParams glText = new GridLayout.LayoutParams(csRow, csCol2);
            grdCurrent.AddView(chkCurrent, glCheckBox);
            grdCurrent.AddView(txbCurrent, glText);
        }

        protected override Java.Lang.Object DoInBackground(params Java.Lang.Object[] @params)
        {
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This controls the gridlayout onscreen via async tasks.  *DEPRECATED*.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            return null;
        }
    }
}
