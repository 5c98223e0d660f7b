/*
 * Reads the main script, found next to the executable or in a sibling Scripts folder when the
 * executable sits in bin, and scans its header directives in every available locale to build one
 * of three UIs. A .uif file goes to a UIFlow designer. A workflow block becomes a vertical diagram
 * whose shapes animate as a BotScriptMonitor reports steps being entered and left. A dashboard
 * block becomes buttons, separators and tabs that run command scripts or built-in window actions.
 * The constructor calls doCheckMeta to fill the shared m-fields, OnSourceInitialized calls
 * doSetupUI once a window handle exists, and doRefreshUI clears the fields and repeats both steps.
 * Ctrl+Alt hotkeys registered for the window arrive as WM_HOTKEY in WndProc and click the mapped
 * button, and a saved dock position is reapplied after rendering and after each refresh.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;

using System.Runtime.InteropServices;
using System.Windows.Media.Animation;
using System.Reflection;
using System.ComponentModel;
using System.Timers;

using cyrevan.wpf;
using cyrevan.core;
using cyrevan.UIAStudio.UIFlow;

namespace cyrevan.UIAStudio.Bot
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, System.Windows.Forms.IWin32Window
    {
        /// <summary>
        /// Static, so every instance and every rebuild reads the same edit-mode switch. While it is
        /// true, buttons built by doSetUpItemsControl get a context menu, a click on the Start
        /// shape no longer runs the script, and miAllowModifyUI_Click has made workflow shapes and
        /// connections modifiable. doRefreshUI sets it back to false before rebuilding. Because
        /// doSetupButtonContextMenu checks it when each button is built, the value at build time
        /// decides whether that button has a menu.
        /// </summary>
        static public bool DashboardModifiable = false;
        /// <summary>
        /// Tray icon built by doSetupUI only when the script asked for one and at least one .ico
        /// file lies next to the executable. It stays invisible until HandleWindowStateChanged
        /// hides the minimized window. NotifyIcon_DoubleClick hides it again, and Window_Closed
        /// disposes it.
        /// </summary>
        private System.Windows.Forms.NotifyIcon notifyIcon = null;
        /// <summary>
        /// Builds the window, reads the main script's header through doCheckMeta, then applies its
        /// title and icon. An icon is only loaded when the XAML gave none and the script named one.
        /// Matching runs in three passes over the .ico files in the executable's folder: exact
        /// name, then name suffix, then the first file found. Example: msIcon 'bot' becomes
        /// 'bot.ico'; with files 'mybot.ico' and 'app.ico' the exact pass fails and the suffix pass
        /// picks 'mybot.ico'. With no .ico files at all, the window keeps no icon.
        /// </summary>
        public MainWindow()
        {
            InitializeComponent();
            // doCheckMeta fills msTitle and msIcon, and the next lines read them, so this call has
            // to stay between InitializeComponent and those lines.
            doCheckMeta();

            // An empty title, which happens when no main script was found, leaves the title from
            // the XAML in place.
            if (!string.IsNullOrEmpty(msTitle)) this.Title = msTitle;
            if (this.Icon == null)
            {
                if (!string.IsNullOrEmpty(msIcon))
                {
                    // Icons are looked up only in the folder of the running assembly, never in the
                    // Scripts folder, even when the script itself came from there.
                    string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
                    string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
                    System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);
                    System.IO.FileInfo[] fileIconArr = dirInfo.GetFiles("*.ico");
                    // doCheckMeta has already lower-cased msIcon. The extension is added only when
                    // missing, so 'bot' and 'bot.ico' look for the same file, and the comparisons
                    // below ignore case anyway.
                    if (!msIcon.EndsWith(".ico", StringComparison.InvariantCultureIgnoreCase))
                    {
                        msIcon = msIcon + ".ico";
                    }
                    if (fileIconArr.Length > 0)
                    {
                        bool bFoundFileIcon = false;
                        System.IO.FileInfo fileOK = null;
                        // First pass: a file whose whole name equals the wanted name, ignoring
                        // case.
                        foreach (System.IO.FileInfo fino in fileIconArr)
                        {
                            if (fino.Name.Equals(msIcon, StringComparison.InvariantCultureIgnoreCase))
                            {
                                bFoundFileIcon = true;
                                fileOK = fino;
                                break;
                            }
                        }
                        // Second pass: any file whose name ends with the wanted name, so 'bot.ico'
                        // also matches 'mybot.ico'; the first such file in GetFiles order wins.
                        if (!bFoundFileIcon)
                        {
                            foreach (System.IO.FileInfo fino in fileIconArr)
                            {
                                if (fino.Name.EndsWith(msIcon, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    bFoundFileIcon = true;
                                    fileOK = fino;
                                    break;
                                }
                            }
                        }
                        // No match at all still gives the window an icon: the first .ico that
                        // GetFiles returned.
                        if (!bFoundFileIcon)
                        {
                            fileOK = fileIconArr[0];
                        }
                        if (fileOK != null)
                        {
                            // fileOK is always set at this point because the array is not empty;
                            // the absolute path becomes a file URI for BitmapImage.
                            this.Icon = new BitmapImage(new Uri(fileOK.FullName));
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Gives a dashboard button a context menu, but only while edit mode is on at the moment
        /// the button is built. Each menu item carries the button in its Tag, and the button
        /// carries its DashboardItem in its own Tag, so the click handler can get from the menu
        /// item to the parsed directive without any other lookup.
        /// </summary>
        private void doSetupButtonContextMenu(Button btn)
        {
            if (!DashboardModifiable) return;

            ContextMenu cmenu = new ContextMenu();
            MenuItem miHide = new MenuItem();
            miHide.Header = "Hide this button.";
            miHide.Click += new RoutedEventHandler(DashboardButtonMenuItem_Hide_Click);
            miHide.Tag = btn;
            cmenu.Items.Add(miHide);

            MenuItem miText = new MenuItem();
            miText.Header = "Modify text of this button.";
            miText.Tag = btn;
            cmenu.Items.Add(miText);

            btn.ContextMenu = cmenu;
        }
        /// <summary>
        /// Hides a dashboard button by turning its directive line in the main script into a comment
        /// and rebuilding the UI from the edited file. For each locale the button directive is
        /// matched against an upper-cased copy of the lines, while the name is cut from the
        /// original lines so its case is kept for comparison. The first directive whose first
        /// comma-separated field equals the button's name, case-sensitive, is prefixed with '# '
        /// and the whole file is written back as UTF-8.
        /// </summary>
        private void DashboardButtonMenuItem_Hide_Click(object sender, RoutedEventArgs e)
        {
            // The Tag chain was set up in doSetupButtonContextMenu and doSetUpItemsControl: menu
            // item to button, button to DashboardItem.
            MenuItem miHideButtion = (MenuItem)sender;
            Button btn = (Button)miHideButtion.Tag;

            DashboardItem dbItem = (DashboardItem)btn.Tag;

            // Uses the same search as startup, so the file edited here is the one the dashboard
            // was read from; a missing or vanished file leaves the script untouched.
            string sFindScriptFullFilePath = doFindMainScript();
            if (!string.IsNullOrEmpty(sFindScriptFullFilePath) && System.IO.File.Exists(sFindScriptFullFilePath))
            {
                string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
                // The file is read twice so that index i points at the same line in both arrays:
                // one copy stays as written for output, the other is upper-cased for matching.
                string[] sScriptFileLinesOriginal = cyrevan.script.common.ScriptUtils.ScriptFileToLines(sFindScriptFullFilePath);
                string[] sScriptFileLines = cyrevan.script.common.ScriptUtils.ScriptFileToLines(sFindScriptFullFilePath);
                for (int iLine = 0; iLine < sScriptFileLines.Length; iLine++) sScriptFileLines[iLine] = sScriptFileLines[iLine].ToUpperInvariant();
                // Once a line has been commented, every later line and every later locale is
                // skipped, so only the first button with that name is hidden even if several share
                // it.
                bool bFoundOK = false;
                foreach (string sLocaleId in locales)
                {
                    StringBuilder sbScript = new StringBuilder();
                    // The directive word differs per locale; upper-casing it matches the
                    // upper-cased lines, so the script may write the directive in any case.
                    string sDirectiveDashboardButton = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.button").ToUpperInvariant();
                    for (int iLine = 0; iLine < sScriptFileLines.Length; iLine++)
                    {
                        if (!bFoundOK)
                        {
                            string sLine = sScriptFileLines[iLine].Trim();
                            if (sLine.StartsWith(sDirectiveDashboardButton))
                            {
                                string sOriginalLine = sScriptFileLinesOriginal[iLine].Trim();
                                // The button text is cut from the original line by the length of
                                // the upper-cased directive, relying on both having the same
                                // prefix length.
                                string sButtonDef = sOriginalLine.Substring(sDirectiveDashboardButton.Length).Trim();
                                if (!string.IsNullOrEmpty(sButtonDef))
                                {
                                    // A plain comma split suffices because only the first field,
                                    // the name, is compared. A line with a name but no comma has
                                    // one part and is not matched here.
                                    string[] parts = sButtonDef.Split(new char[] { ',' });
                                    if (parts.Length > 1)
                                    {
                                        if (dbItem.name.Equals(parts[0].Trim()))
                                        {
                                            bFoundOK = true;
                                            for (int jLine = 0; jLine < iLine; jLine++)
                                            {
                                                sbScript.AppendLine(sScriptFileLinesOriginal[jLine]);
                                            }
                                            // A '#' followed by a space is what doCheckMeta skips
                                            // as a comment; a '#' directly followed by text would
                                            // still be read as a directive, so the space matters.
                                            sbScript.AppendLine("# " + sScriptFileLinesOriginal[iLine]);
                                            for (int jLine = iLine + 1; jLine < sScriptFileLinesOriginal.Length; jLine++)
                                            {
                                                sbScript.AppendLine(sScriptFileLinesOriginal[jLine]);
                                            }

                                            // AppendLine leaves a trailing line break that TrimEnd
                                            // removes. doRefreshUI then re-reads the file on the
                                            // dispatcher, so the hidden button disappears with the
                                            // rebuild.
                                            System.IO.File.WriteAllText(sFindScriptFullFilePath, sbScript.ToString().TrimEnd(), System.Text.Encoding.UTF8);
                                            doRefreshUI();
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Creates a designer shape of the given size and places it on the canvas at left +
        /// OffsetX, top + OffsetY. The shape is not yet a child of any canvas; the caller adds it
        /// and sets up its connectors.
        /// </summary>
        private static FlowItem newFlowItem(Guid id, string title, double left, double top, double width, double height, double OffsetX, double OffsetY)
        {
            FlowItem newItem = new FlowItem(id, title);
            newItem.Width = width;
            newItem.Height = height;
            Canvas.SetLeft(newItem, left + OffsetX);
            Canvas.SetTop(newItem, top + OffsetY);
            return newItem;
        }
        /// <summary>
        /// Type strings stored in WorkflowItem.type. They are also the first part of the keys in
        /// mAllWorkflowItems and mAllWorkflowConnections and are compared with the type the script
        /// monitor reports. The four outcome types (true, false, yes, no) are branch markers that
        /// never get a shape; they only tell the connection pass which item a decision leads to.
        /// </summary>
        const string workflow_item_type_start = "start";
        const string workflow_item_type_process = "process";
        const string workflow_item_type_decision = "decision";
        const string workflow_item_type_decision_true = "decision.true";
        const string workflow_item_type_decision_false = "decision.false";
        const string workflow_item_type_decision_yes = "decision.yes";
        const string workflow_item_type_decision_no = "decision.no";
        const string workflow_item_type_loop = "loop";
        const string workflow_item_type_end = "end";

        /// <summary>
        /// Layout cursor for the single workflow column, reset in doSetupUI before each build. Left
        /// and width define the column used to center each shape, top grows by each shape's height
        /// plus the vertical gap, and the two offsets are added by newFlowItem.
        /// </summary>
        double mWorkflowItemLeft = 0;
        double mWorkflowItemTop = 0;
        double mWorkflowItemWidth = 0;
        double mWorkflowItemVerticalDistance = 0;
        double mWorkflowItemOffsetX = 0;
        double mWorkflowItemOffsetY = 0;


        /// <summary>
        /// Draws the shape for one workflow item at the current layout cursor, styled by an
        /// application resource chosen from the item type, adds it to the canvas with its connector
        /// decorator and stores it in wfi.designerItem. Each shape is centered in the column at
        /// left + (columnWidth - itemWidth) / 2: with left 5 and width 100, a 36-wide start sits at
        /// 5 + 32 = 37 and a 100-wide process at 5. Start and end items are also remembered and
        /// given mouse handlers. Any other type returns null and gets no shape.
        /// </summary>
        private FlowItem doSetUpWorkflowItemsControl(UIFlowCanvas workflowCanvas, WorkflowItem wfi)
        {
            if (wfi.type == workflow_item_type_start)
            {
                FlowItem newItem = newFlowItem(System.Guid.NewGuid(), wfi.name, mWorkflowItemLeft + (mWorkflowItemWidth - wfi.width) / 2, mWorkflowItemTop, wfi.width, wfi.height, mWorkflowItemOffsetX, mWorkflowItemOffsetY);
                Path path = new Path();
                path.SetValue(Control.StyleProperty, Application.Current.Resources["Start"]);
                newItem.Content = path;
                workflowCanvas.Children.Add(newItem);
                workflowCanvas.SetConnectorDecoratorTemplate(newItem);

                wfi.designerItem = newItem;
                // The last start item built becomes mWorkflowItemStart; the handlers below compare
                // their sender with its shape, so they react only to that one shape.
                if (wfi.type.Equals(workflow_item_type_start))
                {
                    mWorkflowItemStart = wfi;
                    mWorkflowItemStart.designerItem.MouseLeftButtonDown += new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
                    mWorkflowItemStart.designerItem.MouseEnter += new MouseEventHandler(FlowItem_MouseEnter);
                    mWorkflowItemStart.designerItem.MouseLeave += new MouseEventHandler(FlowItem_MouseLeave);
                }
                return newItem;
            }
            else if (wfi.type == workflow_item_type_process)
            {
                FlowItem newItem = newFlowItem(System.Guid.NewGuid(), wfi.name, mWorkflowItemLeft + (mWorkflowItemWidth - wfi.width) / 2, mWorkflowItemTop, wfi.width, wfi.height, mWorkflowItemOffsetX, mWorkflowItemOffsetY);
                Path path = new Path();
                path.SetValue(Control.StyleProperty, Application.Current.Resources["Process"]);
                newItem.Content = path;
                workflowCanvas.Children.Add(newItem);
                workflowCanvas.SetConnectorDecoratorTemplate(newItem);

                wfi.designerItem = newItem;
                return newItem;
            }
            else if (wfi.type == workflow_item_type_decision)
            {
                FlowItem newItem = newFlowItem(System.Guid.NewGuid(), wfi.name, mWorkflowItemLeft + (mWorkflowItemWidth - wfi.width) / 2, mWorkflowItemTop, wfi.width, wfi.height, mWorkflowItemOffsetX, mWorkflowItemOffsetY);
                Path path = new Path();
                path.SetValue(Control.StyleProperty, Application.Current.Resources["Decision"]);
                newItem.Content = path;
                workflowCanvas.Children.Add(newItem);
                workflowCanvas.SetConnectorDecoratorTemplate(newItem);

                wfi.designerItem = newItem;
                return newItem;
            }
            else if (wfi.type == workflow_item_type_loop)
            {//wait for loop
                // Loops use the loop-limit shape style but the same 100 by 60 size and process
                // animations that doCheckMeta assigned to them.
                FlowItem newItem = newFlowItem(System.Guid.NewGuid(), wfi.name, mWorkflowItemLeft + (mWorkflowItemWidth - wfi.width) / 2, mWorkflowItemTop, wfi.width, wfi.height, mWorkflowItemOffsetX, mWorkflowItemOffsetY);
                Path path = new Path();
                path.SetValue(Control.StyleProperty, Application.Current.Resources["LoopLimit"]);
                newItem.Content = path;
                workflowCanvas.Children.Add(newItem);
                workflowCanvas.SetConnectorDecoratorTemplate(newItem);

                wfi.designerItem = newItem;
                return newItem;
            }
            else if (wfi.type == workflow_item_type_end)
            {
                FlowItem newItem = newFlowItem(System.Guid.NewGuid(), wfi.name, mWorkflowItemLeft + (mWorkflowItemWidth - wfi.width) / 2, mWorkflowItemTop, wfi.width, wfi.height, mWorkflowItemOffsetX, mWorkflowItemOffsetY);
                Path path = new Path();
                path.SetValue(Control.StyleProperty, Application.Current.Resources["Terminator"]);
                newItem.Content = path;
                workflowCanvas.Children.Add(newItem);
                workflowCanvas.SetConnectorDecoratorTemplate(newItem);

                wfi.designerItem = newItem;
                // The end item is remembered in mWorkflowItemEnd: a single click plays its exit
                // animation through doExitWorkflow, and a double click closes the application
                // through doClose.
                if (wfi.type.Equals(workflow_item_type_end))
                {
                    mWorkflowItemEnd = wfi;
                    mWorkflowItemEnd.designerItem.MouseLeftButtonDown += new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
                    mWorkflowItemEnd.designerItem.MouseDoubleClick += new MouseButtonEventHandler(FlowItem_MouseDoubleClick);
                }
                return newItem;
            }
            // A null result makes doSetupUI skip the item: it takes no vertical space and gets no
            // entry in mAllWorkflowItems.
            return null;
        }

        /// <summary>
        /// Hover effect for the start shape only: the handler is attached to no other shape, and it
        /// still checks the sender. The storyboard named in wfi.enterAnimation ('enterStart') is
        /// looked up with FindResource from the shape upward, which throws when no resource of that
        /// name exists.
        /// </summary>
        private void FlowItem_MouseEnter(object sender, MouseEventArgs e)
        {
            if (mWorkflowItemStart != null)
            {
                if (mWorkflowItemStart.designerItem != null && mWorkflowItemStart.designerItem.Equals(sender))
                {
                    WorkflowItem wfi = mWorkflowItemStart;
                    Path path = wfi.designerItem.Content as Path;
                    if (path != null)
                    {
                        Storyboard sb = (Storyboard)wfi.designerItem.FindResource(wfi.enterAnimation);
                        path.BeginStoryboard(sb);
                    }
                }
            }
        }
        /// <summary>
        /// Counterpart of the hover handler: plays the start shape's exit storyboard ('exitStart')
        /// when the pointer leaves it.
        /// </summary>
        private void FlowItem_MouseLeave(object sender, MouseEventArgs e)
        {
            if (mWorkflowItemStart != null)
            {
                if (mWorkflowItemStart.designerItem != null && mWorkflowItemStart.designerItem.Equals(sender))
                {
                    WorkflowItem wfi = mWorkflowItemStart;
                    Path path = wfi.designerItem.Content as Path;
                    if (path != null)
                    {
                        Storyboard sb = (Storyboard)wfi.designerItem.FindResource(wfi.exitAnimation);
                        path.BeginStoryboard(sb);
                    }
                }
            }
        }
        /// <summary>
        /// Shared by the start and end shapes and told apart by the sender. A click on start runs
        /// the main script only while edit mode is off, so in edit mode clicking the shape does not
        /// start a run. A click on end only plays its exit animation.
        /// </summary>
        private void FlowItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (mWorkflowItemStart != null && mWorkflowItemStart.designerItem != null && mWorkflowItemStart.designerItem.Equals(sender))
            {
                if (!DashboardModifiable)
                {
                    RunUIAScript();
                }
            }
            if (mWorkflowItemEnd != null && mWorkflowItemEnd.designerItem != null && mWorkflowItemEnd.designerItem.Equals(sender))
            {
                doExitWorkflow();
            }
        }
        /// <summary>
        /// Double clicking the end shape closes the window and ends the process through doClose.
        /// </summary>
        private void FlowItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (mWorkflowItemEnd != null && mWorkflowItemEnd.designerItem != null && mWorkflowItemEnd.designerItem.Equals(sender))
            {
                doClose();
            }
        }

        /// <summary>
        /// Script monitor registered with LogManager during workflow runs. RunUIAScript replaces it
        /// before every run, so its enter and exit events animate the shapes of the current
        /// diagram.
        /// </summary>
        private BotScriptMonitor mBSM = null;
        /// <summary>
        /// Mode flags and header values filled by doCheckMeta from the main script and read by
        /// doSetupUI. The dashboard is parsed only when no workflow directive was found, so
        /// mbWorkflow and mbDashboard are not both set by one parse.
        /// </summary>
        bool mbAutoRun = false;
        bool mbDashboard = false;
        bool mbWorkflow = false;
        bool mbNotifyIcon = false;
        string msTitle = string.Empty;
        string msIcon = string.Empty;
        string msHelp = string.Empty;
        /// <summary>
        /// Items in script order, including outcome markers that have no shape. The connection pass
        /// in doSetupUI derives every edge from this order.
        /// </summary>
        IList<WorkflowItem> mWorkflowItems = new List<WorkflowItem>();
        /// <summary>
        /// Edges keyed as 'type.name@Side,type.name@Side', e.g.
        /// 'start.START@Bottom,process.Login@Top', so the same pair of connectors is joined only
        /// once per build.
        /// </summary>
        Dictionary<string, Connection> mAllWorkflowConnections = new Dictionary<string, Connection>();
        /// <summary>
        /// Lookup from 'type.name' (just the type when the name is empty) to the item, used by the
        /// monitor callbacks to find the shape to animate. The first item with a given key is kept,
        /// so a repeated step name animates only the first shape.
        /// </summary>
        Dictionary<string, WorkflowItem> mAllWorkflowItems = new Dictionary<string, WorkflowItem>();
        /// <summary>
        /// Start and end items of the current diagram; kept so that their handlers can be detached
        /// on rebuild and so that handlers can recognize their shapes.
        /// </summary>
        WorkflowItem mWorkflowItemStart = null;
        WorkflowItem mWorkflowItemEnd = null;
        /// <summary>
        /// Top-level dashboard entries in script order; tabs carry their tab items and buttons as
        /// children.
        /// </summary>
        IList<DashboardItem> mDashboardItems = new List<DashboardItem>();
        /// <summary>
        /// Path of the last main script doFindMainScript found, when its search ends with a .uia
        /// file or a .uif next to the executable.
        /// </summary>
        string mMainScriptFile = string.Empty;
        /// <summary>
        /// Turns one dashboard entry into controls in the given item collection, recursing into
        /// tabs. A button whose command is one of the '#' tokens produced by doCheckMeta gets the
        /// matching window action; any other command runs a script through dashboardButton_Click.
        /// The label shows the name followed by the hotkey letter, a parsable hotkey other than B,
        /// S or Q is registered as Ctrl+Alt+key, and a tooltip naming the script is made when the
        /// script line gave none.
        /// </summary>
        private void doSetUpItemsControl(ItemCollection itemCol, DashboardItem dbi)
        {
            if (dbi.type == "button")
            {
                Button btn = new Button();
                bool bRunScript = false;

                btn.Tag = dbi;

                // The '#' tokens are fixed English words that doCheckMeta substituted for the
                // localized directive words, so exact comparison is enough here whatever locale
                // the script used.
                if (dbi.actionCommand.Equals("#CLOSE"))
                {
                    btn.Click += new RoutedEventHandler(miClose_Click);
                }
                else if (dbi.actionCommand.Equals("#MINIMIZE"))
                {
                    btn.Click += new RoutedEventHandler(btnMinimize_Click);
                }
                else if (dbi.actionCommand.Equals("#VIEWSCRIPT"))
                {
                    btn.Click += new RoutedEventHandler(miViewScript_Click);
                }
                else if (dbi.actionCommand.Equals("#REFRESHUI"))
                {
                    btn.Click += new RoutedEventHandler(miRefreshUI_Click);
                }
                else if (dbi.actionCommand.Equals("#ABOUT"))
                {
                    btn.Click += new RoutedEventHandler(miAbout_Click);
                }
                else if (dbi.actionCommand.StartsWith("#HELP"))
                {
                    btn.Click += new RoutedEventHandler(miHelp_Click);
                }
                else if (dbi.actionCommand.Equals("#ABORT"))
                {
                    // Abort defaults to the letter Q, the same letter doAbortScript sends with
                    // Ctrl+Alt. Q is left out of registration below, so this window never claims
                    // that combination itself.
                    btn.Click += new RoutedEventHandler(doAbortScript);
                    if (string.IsNullOrEmpty(dbi.hotkey)) dbi.hotkey = "Q";
                }
                else
                {
                    btn.Click += new RoutedEventHandler(dashboardButton_Click);
                    bRunScript = true;
                }
                // Example: name 'Build' with hotkey 'F' is labeled 'Build F'; without a hotkey
                // only the name is shown.
                if (!string.IsNullOrEmpty(dbi.hotkey))
                {
                    btn.Content = dbi.name + " " + dbi.hotkey;
                }
                else
                {
                    btn.Content = dbi.name;
                }
                btn.Margin = new Thickness(2);

                // Adds the context menu only if edit mode is on at this moment, then appends the
                // button to the parent list.
                doSetupButtonContextMenu(btn);
                itemCol.Add(btn);

                if (!string.IsNullOrEmpty(dbi.hotkey))
                {
                    System.Windows.Forms.Keys btnHotKey;
                    // A one-character hotkey such as 'F' parses as the key name Keys.F. A text
                    // that is not a key name is silently skipped and the label still shows it.
                    if (Enum.TryParse<System.Windows.Forms.Keys>(dbi.hotkey, out btnHotKey))
                    {
                        // B, S and Q are never registered here, so those buttons show the letter
                        // but get no Ctrl+Alt hotkey from this window.
                        if (btnHotKey != System.Windows.Forms.Keys.B && btnHotKey != System.Windows.Forms.Keys.S && btnHotKey != System.Windows.Forms.Keys.Q)
                        {
                            // The handle comes from the window's HwndSource, which exists because
                            // doSetupUI runs from OnSourceInitialized; before that the explicit
                            // Handle property returns IntPtr.Zero.
                            IntPtr hWnd = ((System.Windows.Forms.IWin32Window)this).Handle;
                            WindowUtils.SetCustomHotKey(hWnd, ModifierKeys.Alt | ModifierKeys.Control, btnHotKey);
                            // Removing before adding lets the newest button own a reused key, so
                            // after a refresh, or when two buttons share a letter, the key clicks
                            // the button built last.
                            if (HotkeyButtonDictionary.ContainsKey(btnHotKey)) HotkeyButtonDictionary.Remove(btnHotKey);
                            HotkeyButtonDictionary.Add(btnHotKey, btn);
                        }
                    }
                }

                // A tooltip from the script, or from a built-in command's description, takes
                // priority over the generated one.
                string sTooltip = dbi.tooltip;
                if (string.IsNullOrEmpty(dbi.tooltip))
                {
                    if (bRunScript)
                    {
                        // Only script buttons get a generated tooltip, and only when
                        // FindCommandScriptFile resolves the command to an existing file. Example:
                        // command 'deploy' with the executable in bin resolves to
                        // ..\Scripts\deploy.uia, and the tooltip ends with "deploy" in quotes.
                        string sFindScriptFullFilePath = FindCommandScriptFile(dbi.actionCommand);
                        if (!string.IsNullOrEmpty(sFindScriptFullFilePath))
                        {
                            string sScriptBaseName = System.IO.Path.GetFileNameWithoutExtension(sFindScriptFullFilePath);
                            sTooltip = WPFResourceService.GetUIString("msg_clicktoexecutescript") + "\"" + sScriptBaseName + "\"";
                        }
                    }
                }
                // Example: hotkey 'F' and tooltip 'Build it' give 'Build it', a line break, the
                // localized shortcut text and 'Ctrl + Alt + F'; without a tooltip only the
                // shortcut part is shown.
                if (!string.IsNullOrEmpty(dbi.hotkey))
                {
                    if (!string.IsNullOrEmpty(sTooltip))
                    {
                        sTooltip = sTooltip + " \n" + WPFResourceService.GetUIString("msg_shortcutis") + "Ctrl + Alt + " + dbi.hotkey;
                    }
                    else
                    {
                         sTooltip = WPFResourceService.GetUIString("msg_shortcutis") + "Ctrl + Alt + " + dbi.hotkey;
                    }
                }
                if (!string.IsNullOrEmpty(sTooltip))
                {
                    btn.ToolTip = sTooltip;
                }
            }
            else if (dbi.type == "separator")
            {
                // A separator entry becomes a plain Separator in the current list, top level or
                // inside a tab.
                itemCol.Add(new Separator());
            }
            else if (dbi.type == "tab")
            {
                // A tab entry becomes one TabControl. Only children of type 'tabitem' become tabs;
                // each tab holds an ItemsControl filled by recursing on its own children, so
                // buttons inside tabs get the same commands, hotkeys and tooltips as top-level
                // ones.
                TabControl tc = new TabControl();
                itemCol.Add(tc);

                foreach (DashboardItem dbItem in dbi.children)
                {
                    if (dbItem.type == "tabitem")
                    {
                        TabItem tabItem = new TabItem();

                        if (!string.IsNullOrEmpty(dbItem.name))
                        {
                            tabItem.Header = dbItem.name;
                        }
                        if (!string.IsNullOrEmpty(dbItem.tooltip))
                        {
                            tabItem.ToolTip = dbItem.tooltip;
                        }

                        tc.Items.Add(tabItem);

                        ItemsControl ic = new ItemsControl();
                        tabItem.Content = ic;

                        foreach (DashboardItem dbItemchild in dbItem.children)
                        {
                            doSetUpItemsControl(ic.Items, dbItemchild);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Joins two shapes by named connectors such as 'Top', 'Bottom' or 'Right'. Each connector
        /// lives in the template of the 'PART_ConnectorDecorator' part of the shape's template, so
        /// the decorator template is applied first to let FindName see connectors that would
        /// otherwise appear only after layout. If a shape's template has no such part, the
        /// decorator is null and the following call throws.
        /// </summary>
        private Connection CreateItemsConnection(FlowItem item1, string connector1, FlowItem item2, string connector2)
        {
            // find the two ConnectorDecorators
            Control decorator1 = item1.Template.FindName("PART_ConnectorDecorator", item1) as Control;
            // ApplyTemplate builds the decorator's visual tree now, while the shapes have just
            // been added and not yet laid out.
            decorator1.ApplyTemplate();
            // get the named connector
            Connector connectorItem1 = decorator1.Template.FindName(connector1, decorator1) as Connector;

            // find the two ConnectorDecorators
            Control decorator2 = item2.Template.FindName("PART_ConnectorDecorator", item2) as Control;
            decorator2.ApplyTemplate();
            // get the named connector
            Connector connectorItem2 = decorator2.Template.FindName(connector2, decorator2) as Connector;

            return new Connection(connectorItem1, connectorItem2);
        }

        /// <summary>
        /// Linear search from iStart onward for the first item whose name equals sname exactly,
        /// case-sensitive; returns null when none follows. Because callers pass upper-cased names,
        /// only steps whose names are written in upper case in the script can be branch targets,
        /// and targets before the marker are never found.
        /// </summary>
        private WorkflowItem FindNextItem(IList<WorkflowItem> workflowItems, int iStart, string sname)
        {
            for (int i = iStart; i < workflowItems.Count; i++)
            {
                if (workflowItems[i].name.Equals(sname))
                {
                    return workflowItems[i];
                }
            }
            return null;
        }


        /// <summary>
        /// Builds the visible UI from the state doCheckMeta left. It unhooks the previous start and
        /// end shapes, queues an autorun, loads a .uif into the UIFlow designer, lays out the
        /// workflow diagram with its connections or fills the dashboard, and creates the tray icon.
        /// It runs from OnSourceInitialized and again from doRefreshUI, so each part clears what it
        /// rebuilds. Both the workflow and dashboard parts set the window to size to its content,
        /// and the one that runs last decides which panel is visible.
        /// </summary>
        private void doSetupUI()
        {
            if (mWorkflowItemStart != null)
            {
                if (mWorkflowItemStart.designerItem != null)
                {
                    // Removing with a new delegate works because delegates compare equal by target
                    // and method, so this detaches the handlers attached when these shapes were
                    // built.
                    mWorkflowItemStart.designerItem.MouseLeftButtonDown -= new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);

                    mWorkflowItemStart.designerItem.MouseEnter -= new MouseEventHandler(FlowItem_MouseEnter);
                    mWorkflowItemStart.designerItem.MouseLeave -= new MouseEventHandler(FlowItem_MouseLeave);
                }
                mWorkflowItemStart = null;
            }
            if (mWorkflowItemEnd != null)
            {
                if (mWorkflowItemEnd.designerItem != null)
                {
                    mWorkflowItemEnd.designerItem.MouseLeftButtonDown -= new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
                    mWorkflowItemEnd.designerItem.MouseDoubleClick -= new MouseButtonEventHandler(FlowItem_MouseDoubleClick);
                }
                mWorkflowItemEnd = null;
            }
            // BeginInvoke queues the run behind the rest of this setup, so the UI is complete
            // before the script starts.
            if (mbAutoRun)
            {
                this.Dispatcher.BeginInvoke(new Action(RunUIAScript), System.Windows.Threading.DispatcherPriority.Normal, null);
            }

            // The .uif file's own folder is the base for relative file references. Example: a flow
            // in folder 'Flows' referring to 'a.uia' resolves to Flows\a.uia; the absolute path is
            // stored only when that file exists.
            if (mbUIFlow)
            {
                uiflowUI.Designer.Load(mUIFFile);
                string sUIFDirectory = new System.IO.FileInfo(mUIFFile).Directory.FullName;
                IEnumerable<FlowItem> uiflowItems = uiflowUI.Designer.Children.OfType<FlowItem>();
                foreach (FlowItem uiflowItem in uiflowItems)
                {
                    if (!string.IsNullOrEmpty(uiflowItem.FileReference))
                    {
                        string sAbsoluteFilePath = string.Empty;
                        if (System.IO.Path.IsPathRooted(uiflowItem.FileReference))
                        {
                            sAbsoluteFilePath = uiflowItem.FileReference;
                        }
                        else
                        {
                            sAbsoluteFilePath = System.IO.Path.Combine(sUIFDirectory, uiflowItem.FileReference);
                        }
                        if (System.IO.File.Exists(sAbsoluteFilePath))
                        {
                            uiflowItem._absoluteFilePath = sAbsoluteFilePath;
                        }
                        // Start items that reference a file are set to run it on click; items
                        // without a file reference are left as they are.
                        if (uiflowItem.TypeTag.Equals("Start"))
                        {
                            uiflowItem.RunOnClick = true;
                        }
                    }
                }
                this.uiflowUI.Visibility = System.Windows.Visibility.Visible;
                this.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip;
                this.SizeToContent = SizeToContent.WidthAndHeight;
                // The UIFlow monitor is looked up by name in LogManager, so repeated setups and
                // runs register it only once per process.
                if (LogManager.Instance.FindScriptLog("UIFlowScriptMonitor") == null)
                {
                    UIFlowScriptMonitor uiflowMonitor = new UIFlowScriptMonitor(uiflowUI.Designer);
                    if (!string.IsNullOrEmpty(mUIFFile))
                    {
                        uiflowMonitor.OpenUIFlowFiles.Add(mUIFFile);
                    }
                    uiflowMonitor.Enabled = true;
                    LogManager.Instance.AddScriptLog(uiflowMonitor);
                }
            }

            // The diagram is built only when the workflow directive was found and produced at
            // least one item.
            if (mbWorkflow && mWorkflowItems.Count > 0)
            {
                // A new item map, an empty canvas and no selection: every rebuild starts from
                // nothing.
                mAllWorkflowItems = new Dictionary<string, WorkflowItem>();
                workflowItemsUI.Children.Clear();
                workflowItemsUI.SelectionService.ClearSelection();

                // Column of width 100 starting 5 from the left and 20 from the top, with 50
                // between shapes. Example: a start 36 high at top 20, the next shape at 20 + 36 +
                // 50 = 106, and after a process 60 high the next at 106 + 60 + 50 = 216.
                mWorkflowItemLeft = 0;
                mWorkflowItemTop = 0;
                mWorkflowItemWidth = 100;
                mWorkflowItemVerticalDistance = 50;
                mWorkflowItemOffsetX = 0;
                mWorkflowItemOffsetY = 0;

                mWorkflowItemLeft += 5;
                mWorkflowItemTop += 20;
                foreach (WorkflowItem wfi in mWorkflowItems)
                {
                    // Outcome markers get no shape and take no space; they only matter to the
                    // connection pass below.
                    if (wfi.type.Equals(workflow_item_type_decision_true) || wfi.type.Equals(workflow_item_type_decision_false) || wfi.type.Equals(workflow_item_type_decision_yes) || wfi.type.Equals(workflow_item_type_decision_no))
                    {
                        continue;//Ignore these items! 
                    }

                    FlowItem fiWorkflowItem = doSetUpWorkflowItemsControl(workflowItemsUI, wfi);
                    if (fiWorkflowItem == null)
                    {
                        continue;
                    }
                    // Key example: type 'process' with name 'Login' gives 'process.Login', the
                    // same text MBSM_EnterWorkflowItem builds from the monitor's type and name. A
                    // duplicate key keeps the first item.
                    if (!string.IsNullOrEmpty(wfi.type))
                    {
                        string key = wfi.type;

                        if (!string.IsNullOrEmpty(wfi.name))
                        {
                            key = key + "." + wfi.name;
                        }
                        if (!mAllWorkflowItems.ContainsKey(key))
                        {
                            mAllWorkflowItems.Add(key, wfi);
                        }
                    }
                    // Only items that got a shape move the cursor down: the item's own height plus
                    // the vertical gap.
                    mWorkflowItemTop += wfi.height;
                    mWorkflowItemTop += (mWorkflowItemVerticalDistance);
                }
                // Second pass in script order. flowItemLast and wfiLast hold the previous item,
                // and wfiDecision with flowItemDecision hold the decision whose outcome markers
                // are being read.
                FlowItem flowItemLast = null;
                WorkflowItem wfiLast = null;
                FlowItem flowItemDecision = null;
                WorkflowItem wfiDecision = null;
                string sKey;
                WorkflowItem wfiNext;
                mAllWorkflowConnections = new Dictionary<string, Connection>();
                for (int i = 0; i < mWorkflowItems.Count; i++) // Loop with the for collection
                {
                    WorkflowItem wfi = mWorkflowItems[i]; ;
                    FlowItem flowItem = wfi.designerItem;

                    // A true or yes marker right after a decision draws from the decision's bottom
                    // to the top of the step it names, searched only among later items. The label
                    // is the last dot-separated part of the localized directive, so a directive
                    // text 'UIA_WORKFLOW.DECISION.TRUE' labels the edge 'TRUE'.
                    if ((wfi.type.Equals(workflow_item_type_decision_true) || wfi.type.Equals(workflow_item_type_decision_yes)) && wfiDecision != null)
                    {
                        wfiNext = FindNextItem(mWorkflowItems, i + 1, wfi.name.ToUpperInvariant());
                        if (wfiNext != null)
                        {
                            sKey = wfiDecision.type + "." + wfiDecision.name + "@Bottom" + "," + wfiNext.type + "." + wfiNext.name + "@Top";
                            if (!mAllWorkflowConnections.ContainsKey(sKey))
                            {
                                Connection line = CreateItemsConnection(flowItemDecision, "Bottom", wfiNext.designerItem, "Top");
                                line.Label = WPFResourceService.GetUIString("directive.workflow." + wfi.type).Split(new char[] { '.' })
                                                 .LastOrDefault();//取directive.workflow.decision.true最后一个阶段的文字
                                workflowItemsUI.Children.Add(line);
                                mAllWorkflowConnections.Add(sKey, line);
                            }
                        }
                    }
                    else if ((wfi.type.Equals(workflow_item_type_decision_false) || wfi.type.Equals(workflow_item_type_decision_no)) && wfiDecision != null)
                    {
                        WorkflowItem wfiNextFalse = null;
                        if (wfi.name.StartsWith("#"))//"#" start means Final Label
                        {
                            wfiNextFalse = FindNextItem(mWorkflowItems, i + 1, wfi.name.ToUpperInvariant().Split(new char[] { '.' }).LastOrDefault()); //Final with "Label"
                        }
                        else
                        {
                            wfiNextFalse = FindNextItem(mWorkflowItems, i + 1, wfi.name.ToUpperInvariant()); //As Workflow Item
                        }
                        // A false or no branch runs from the decision's right side to the target's
                        // right side, so it stays beside the straight column of bottom-to-top
                        // edges.
                        if (wfiNextFalse != null)
                        {
                            sKey = wfiDecision.type + "." + wfiDecision.name + "@Right" + "," + wfiNextFalse.type + "." + wfiNextFalse.name + "@Right";
                            if (!mAllWorkflowConnections.ContainsKey(sKey))
                            {
                                Connection line = CreateItemsConnection(flowItemDecision, "Right", wfiNextFalse.designerItem, "Right");
                                line.Label = WPFResourceService.GetUIString("directive.workflow." + wfi.type).Split(new char[] { '.' })
                                                 .LastOrDefault();//取directive.workflow.decision.false最后一个阶段的文字
                                workflowItemsUI.Children.Add(line);
                                mAllWorkflowConnections.Add(sKey, line);
                            }
 
                        }
                    }
                    //do not add workflow_item_type_decision_true/workflow_item_type_decision_false/workflow_item_type_decision_yes/workflow_item_type_decision_no
                    else if (flowItemLast != null
                        && !wfiLast.type.Equals(workflow_item_type_decision_true)
                        && !wfiLast.type.Equals(workflow_item_type_decision_yes)
                        && !wfiLast.type.Equals(workflow_item_type_decision_false)
                        && !wfiLast.type.Equals(workflow_item_type_decision_no)
                        && (wfiLast.type.Equals(workflow_item_type_start) || wfiLast.type.Equals(workflow_item_type_process) || wfi.type.Equals(workflow_item_type_end))
                        )
                    {
                        // Straight edge from the previous shape's bottom to this one's top. It is
                        // drawn when the previous item is a start or a process, or when this item
                        // is the end, so a decision or loop is joined directly only to an end that
                        // follows it. A marker leaves flowItemLast null, so the item after a
                        // marker gets no straight edge.
                        sKey = wfiLast.type + "." + wfiLast.name + "@Bottom" + "," + wfi.type + "." + wfi.name + "@Top";

                        if (!mAllWorkflowConnections.ContainsKey(sKey))
                        {
                            Connection line = CreateItemsConnection(flowItemLast, "Bottom", flowItem, "Top");
                            workflowItemsUI.Children.Add(line);
                            mAllWorkflowConnections.Add(sKey, line);
                        }
                    }

                    // Markers store a null shape here, which is what stops a straight edge from a
                    // marker to the next item.
                    flowItemLast = flowItem;
                    wfiLast = wfi;

                    if (wfi.type.Equals(workflow_item_type_decision))
                    {
                        wfiDecision = wfi;
                        flowItemDecision = flowItem;
                    }
                    //decision's decision.true/decision.false must follows decision!!!!
                    if (!wfi.type.StartsWith(workflow_item_type_decision))
                    {
                        // StartsWith also matches the plain decision type, so the decision just
                        // stored survives this check; its outcome markers keep it open, and any
                        // other item closes it.
                        wfiDecision = null;
                        flowItemDecision = null;
                    }
                }
                // Forces the canvas to redraw after shapes and edges were added in bulk.
                workflowItemsUI.InvalidateVisual();

                ContentControl scc = new ContentControl();
                scc.MinHeight = 32;
                scc.Background = Brushes.Transparent;
                workflowItemsUI.Children.Add(scc);

                // Workflow mode: diagram shown, dashboard and logo hidden, and the window
                // resizable with a grip and sized to its content from a starting width of 64.
                this.workflowUI.Visibility = System.Windows.Visibility.Visible;
                this.dashboardUI.Visibility = System.Windows.Visibility.Hidden;
                this.imgLogo.Visibility = System.Windows.Visibility.Hidden;
                this.imgLogo.Width = 64;
                this.imgLogo.Height = 64;
                this.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip;
                this.Width = 64;
                this.SizeToContent = SizeToContent.WidthAndHeight;
            }

            // Dashboard mode needs the dashboard directive and at least one parsed entry; the list
            // is cleared first, so a rebuild does not add buttons twice.
            if (mbDashboard && mDashboardItems.Count > 0)
            {
                dashboardItemsUI.Items.Clear();
                foreach (DashboardItem dbi in mDashboardItems)
                {
                    doSetUpItemsControl(dashboardItemsUI.Items, dbi);
                }

                // A transparent spacer at least 32 high ends the list, leaving empty space after
                // the last entry.
                ContentControl scc = new ContentControl();
                scc.MinHeight = 32;
                scc.Background = Brushes.Transparent;
                dashboardItemsUI.Items.Add(scc);

                this.dashboardUI.Visibility = System.Windows.Visibility.Visible;
                this.workflowUI.Visibility = System.Windows.Visibility.Hidden;
                this.imgLogo.Visibility = System.Windows.Visibility.Hidden;
                this.imgLogo.Width = 64;
                this.imgLogo.Height = 64;
                this.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip;
                this.Width = 64;
                this.SizeToContent = SizeToContent.WidthAndHeight;
            }
            // The tray icon always uses the first .ico file next to the executable, independent of
            // the icon directive. Without any .ico no tray icon is made, and minimizing then
            // behaves as usual.
            if (mbNotifyIcon)
            {
                string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(sLocation);
                System.IO.FileInfo[] fileIconArr = fileInfo.Directory.GetFiles("*.ico");
                if (fileIconArr.Length > 0)
                {
                    // A tray icon from an earlier setup is disposed before a new one replaces it,
                    // so refreshes do not pile up icons.
                    if (notifyIcon != null) notifyIcon.Dispose();
                    notifyIcon = new System.Windows.Forms.NotifyIcon();
                    notifyIcon.Icon = new System.Drawing.Icon(fileIconArr[0].FullName);
                    // The icon is left invisible here; HandleWindowStateChanged shows it when the
                    // window is minimized.
                    notifyIcon.DoubleClick += new EventHandler(NotifyIcon_DoubleClick);
                }
            }
        }

        /// <summary>
        /// Reverses the minimize-to-tray step: shows the hidden window, restores it from minimized
        /// and removes the tray icon until the next minimize.
        /// </summary>
        void NotifyIcon_DoubleClick(object sender, EventArgs e)
        {
            this.Show();//从托盘中恢复主窗口的显示
            this.WindowState = WindowState.Normal;
            notifyIcon.Visible = false;
        }
        /// <summary>
        /// Runs once the window's HWND exists. The hook is needed for WndProc to see hotkey
        /// messages, and doSetupUI needs the handle to register button hotkeys, so setup waits for
        /// this point instead of running in the constructor.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            //注册客户端消息处理程序WndProc
            System.Windows.Interop.HwndSource source = System.Windows.Interop.HwndSource.FromHwnd(((System.Windows.Forms.IWin32Window)this).Handle);
            source.AddHook(new System.Windows.Interop.HwndSourceHook(WndProc));
            doSetupUI();
        }

        /// <summary>
        /// Registered hotkey to button; filled by doSetUpItemsControl and read by WndProc on every
        /// hotkey message.
        /// </summary>
        IDictionary<System.Windows.Forms.Keys, Button> HotkeyButtonDictionary = new Dictionary<System.Windows.Forms.Keys, Button>();
        /// <summary>
        /// Message hook on the window. For WM_HOTKEY it decodes the key from the message and raises
        /// Click on the mapped button, so a hotkey runs exactly the same handler as a mouse click.
        /// handled is never set and zero is returned, so every message, hotkeys included, continues
        /// to normal processing.
        /// </summary>
        IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref Boolean handled)
        {
            //返回值在C#中 IntPtr 和int 等效
            //hWnd:  消息关联窗口句柄
            //msg: 消息ID
            //wParam,lParam: 消息附加参数
            //handled: 是否已经处理
            System.Windows.Forms.Message m = System.Windows.Forms.Message.Create(hwnd, msg, wParam, lParam);
            const int WM_HOTKEY = 0x0312;
            if (m.Msg == WM_HOTKEY)
            {
                System.Windows.Forms.Keys key = Win32Utils.KeysFromMessage(m);
                ModifierKeys modifiers = Win32Utils.KeyModifiersFromMessage(m);
                if (WindowUtils.HOTKEY_MAGIC_ID_CUSTOM_COUNT > 0)
                {
                    Button btn;
                    if (HotkeyButtonDictionary.TryGetValue(key, out btn))
                    {
                        // Raising the routed ClickEvent calls whatever handlers were added to
                        // btn.Click, built-in action or script alike.
                        btn.RaiseEvent(new RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
                    }
                }
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Explicit WinForms IWin32Window implementation, used to get the handle for hotkey
        /// registration and the hook. It returns IntPtr.Zero while the window has no
        /// PresentationSource yet.
        /// </summary>
        IntPtr System.Windows.Forms.IWin32Window.Handle
        {
            get
            {
                System.Windows.Interop.IWin32Window window = (System.Windows.Interop.IWin32Window)PresentationSource.FromVisual(this);
                if (window != null)
                    return window.Handle;
                return IntPtr.Zero;
            }
        }
        /// <summary>
        /// Runs the script named by the button's command with the '{...}' parameter text that
        /// doCheckMeta split off, which may be empty.
        /// </summary>
        private void dashboardButton_Click(object sender, RoutedEventArgs e)
        {
            Button btn = (Button)sender;
            DashboardItem dbi = (DashboardItem)btn.Tag;

            doRunUIACommandScript(dbi.actionCommand,dbi.actionParameter);
        }

        /// <summary>
        /// Prepares the script resolver: the UI locale first, then its design-time, run-time and UI
        /// instances. Static and internal, so it can be called without a window.
        /// </summary>
        internal static void InitializeUIA()
        {
            cyrevan.script.common.ResolverFactory.InitlizeUILocale();
            cyrevan.script.common.ResolverFactory.InitializeDesignTimeInstance();
            cyrevan.script.common.ResolverFactory.InitializeRunTimeInstance();
            cyrevan.script.common.ResolverFactory.InitializeUIInstance();
        }
        /// <summary>
        /// Plays the end shape's exit storyboard when the diagram has an end. It runs before every
        /// script run and when the end shape is clicked; the monitor's exit event for the end item
        /// is ignored, so this is the only place that animation plays.
        /// </summary>
        private void doExitWorkflow()
        {
            if (mWorkflowItemEnd != null)
            {
                WorkflowItem wfi = mWorkflowItemEnd;
                Path path = wfi.designerItem.Content as Path;
                if (path != null)
                {
                    Storyboard sb = (Storyboard)wfi.designerItem.FindResource(wfi.exitAnimation);
                    path.BeginStoryboard(sb);
                }
            }
        }
        /// <summary>
        /// Starts the main script. In workflow mode the previous monitor is detached and removed
        /// from LogManager and a fresh one is hooked up, so animations follow only the current run.
        /// In UIFlow mode the UIFlow monitor is added if missing; with no mode the logo's
        /// 'rotateStart' storyboard spins. Topmost is turned off during the run and set back in
        /// finally, even when the script throws.
        /// </summary>
        private void RunUIAScript()
        {
            doExitWorkflow();

            if (mbDashboard || mbWorkflow)
            {
                if (mbWorkflow)
                {
                    if (mBSM != null)
                    {
                        mBSM.EnterWorkflowItem -= new BotScriptMonitor.WorkflowItemEventHandler(MBSM_EnterWorkflowItem);
                        mBSM.ExitWorkflowItem -= new BotScriptMonitor.WorkflowItemEventHandler(MBSM_ExitWorkflowItem);
                        LogManager.Instance.RemoveScriptLog(mBSM);
                        mBSM = null;
                    }
                    // Always true after the block above, so every workflow run gets a new monitor.
                    if (mBSM == null)
                    {
                        mBSM = new BotScriptMonitor();
                        mBSM.EnterWorkflowItem += new BotScriptMonitor.WorkflowItemEventHandler(MBSM_EnterWorkflowItem);
                        mBSM.ExitWorkflowItem += new BotScriptMonitor.WorkflowItemEventHandler(MBSM_ExitWorkflowItem);
                        LogManager.Instance.AddScriptLog(mBSM);
                    }
                }
            }
            else
            {
                if (mbUIFlow)
                {
                    if (LogManager.Instance.FindScriptLog("UIFlowScriptMonitor") == null)
                    {
                        UIFlowScriptMonitor uiflowMonitor = new UIFlowScriptMonitor(uiflowUI.Designer);
                        if (!string.IsNullOrEmpty(mUIFFile))
                        {
                            uiflowMonitor.OpenUIFlowFiles.Add(mUIFFile);
                        }
                        uiflowMonitor.Enabled = true;
                        LogManager.Instance.AddScriptLog(uiflowMonitor);
                    }
                }
                else
                {
                    imgLogo.BeginStoryboard((Storyboard)this.FindResource("rotateStart"));
                }
            }
            
            try
            {
                Topmost = false;//make sure after running script, showmessagebox can be seen!
                doRunUIAScript();
            }
            finally
            {
                Topmost = true;
            }
        }
        /// <summary>
        /// Called by the monitor when the running script enters a workflow step. It rebuilds the
        /// 'type.name' key used in mAllWorkflowItems, e.g. 'process' and 'Login' give
        /// 'process.Login', and plays that shape's enter storyboard. An empty type, an unknown key,
        /// an item without animation name or shape, or a shape without a Path is ignored.
        /// </summary>
        private void MBSM_EnterWorkflowItem(string type, string workflow, string name)
        {
            Debug.Print("MBSM_EnterWorkflowItem\t" + type + "\t" + workflow + "\t" + name);
            if (string.IsNullOrEmpty(type)) return;

            string key = type + "." + name;
            WorkflowItem wfi = null;
            if (mAllWorkflowItems.TryGetValue(key, out wfi))
            {
                if (!string.IsNullOrEmpty(wfi.enterAnimation))
                {
                    if (wfi.designerItem != null)
                    {
                        Path path = wfi.designerItem.Content as Path;
                        if (path != null)
                        {
                            Storyboard sb = (Storyboard)wfi.designerItem.FindResource(wfi.enterAnimation);
                            path.BeginStoryboard(sb);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Mirror of the enter handler that plays the exit storyboard; the end item is skipped
        /// because doExitWorkflow plays its exit at the start of the next run and on click.
        /// </summary>
        private void MBSM_ExitWorkflowItem(string type, string workflow, string name)
        {
            Debug.Print("MBSM_ExitWorkflowItem\t" + type + "\t" + workflow + "\t" + name);
            if (string.IsNullOrEmpty(type)) return;

            string key = type + "." + name;
            WorkflowItem wfi = null;
            if (mAllWorkflowItems.TryGetValue(key, out wfi))
            {
                if (!string.IsNullOrEmpty(wfi.exitAnimation))
                {
                    if (wfi.designerItem != null)
                    {
                        if (mWorkflowItemEnd != null && wfi.type.Equals(workflow_item_type_end))
                        {
                            return;//Ignore END Exit
                        }
                        Path path = wfi.designerItem.Content as Path;
                        if (path != null)
                        {
                            Storyboard sb = (Storyboard)wfi.designerItem.FindResource(wfi.exitAnimation);
                            path.BeginStoryboard(sb);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Opens the main script in an editor with Topmost turned off, so the editor is not kept
        /// behind this window; finally restores Topmost even if opening fails.
        /// </summary>
        private void ViewUIAScript()
        {
            try
            {
                Topmost = false;
                doViewUIAScript();
            }
            finally
            {
                Topmost = true;
            }
        }

        /// <summary>
        /// Saved position of the window on the work area; the name is written to botdockstate.cfg
        /// and applied by _doDock, and None leaves the window where it is.
        /// </summary>
        enum BotDockState { None, Left, TopLeft, Top, TopRight, Right, BottomRight, Bottom, BottomLeft, Center };

        /// <summary>
        /// Finds the main script and records it in mMainScriptFile. Any .uif next to the executable
        /// wins. Then each locale's msg.main text, lower-cased with '.uia' added, is tried there;
        /// if a locale's text were 'Main', the name tried is 'main.uia'. Only when the executable
        /// folder is named bin is ..\Scripts searched the same way, ending with the only or first
        /// .uia found there. Returns an empty string when nothing matches.
        /// </summary>
        private string doFindMainScript()
        {
            string sFileFullName = string.Empty;

            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);
            //先查找UIFlow格式的脚本文件
            System.IO.FileInfo[] fileArrDefaultScriptUIF = dirInfo.GetFiles("*.uif");
            bool bFoundUIfScriptFile = false;
            if (fileArrDefaultScriptUIF.Length > 0)
            {
                bFoundUIfScriptFile = true;
                mMainScriptFile = fileArrDefaultScriptUIF[0].FullName;
                return fileArrDefaultScriptUIF[0].FullName;
            }
            else
            {
                string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
                //第一次查找主脚本，要求当前目录！
                foreach (string sLocaleId in locales)
                {
                    //没有优先次序，找到就停止
                    string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                    // A pattern without wildcards makes GetFiles an exact name lookup,
                    // case-insensitive on Windows file systems; the first locale that finds a file
                    // stops the search.
                    System.IO.FileInfo[] fileArr = dirInfo.GetFiles(sLocalMainScriptFile);
                    if (fileArr != null && fileArr.Length > 0)
                    {
                        sFileFullName = fileArr[0].FullName;
                        break;
                    }
                }

                //第二次查找主脚本，只在"bin"目录下进行
                if (string.IsNullOrEmpty(sFileFullName) && !bFoundUIfScriptFile)
                {
                    // The Scripts fallback applies only when the executable sits in a folder
                    // called bin, in any case, and that folder has a parent with a Scripts folder.
                    if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                    {
                        string sScriptsDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                        if (System.IO.Directory.Exists(sScriptsDirectory))
                        {
                            System.IO.DirectoryInfo scriptsDirInfo = new System.IO.DirectoryInfo(sScriptsDirectory);
                            //先查找UIFlow格式的脚本文件
                            System.IO.FileInfo[] fileArrDefaultScriptUIF2 = scriptsDirInfo.GetFiles("*.uif");
                            if (fileArrDefaultScriptUIF2.Length > 0)
                            {
                                bFoundUIfScriptFile = true;
                                return fileArrDefaultScriptUIF2[0].FullName;
                            }
                            else
                            {
                                foreach (string sLocaleId in locales)
                                {
                                    //没有优先次序，找到就停止
                                    string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                                    System.IO.FileInfo[] fileArr = scriptsDirInfo.GetFiles(sLocalMainScriptFile);
                                    if (fileArr != null && fileArr.Length > 0)
                                    {
                                        sFileFullName = fileArr[0].FullName;
                                        break;
                                    }
                                }

                                // Without a localized main name, a single .uia in Scripts is
                                // taken, and with several the first one GetFiles returns.
                                if (string.IsNullOrEmpty(sFileFullName))
                                {
                                    System.IO.FileInfo[] fileArr = scriptsDirInfo.GetFiles("*.uia");
                                    if (fileArr != null && fileArr.Length == 1)
                                    {
                                        sFileFullName = fileArr[0].FullName;
                                    }
                                    if (string.IsNullOrEmpty(sFileFullName))
                                    {
                                        if (fileArr != null && fileArr.Length > 1)
                                        {
                                            sFileFullName = fileArr[0].FullName;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                if (!string.IsNullOrEmpty(sFileFullName))
                {
                    mMainScriptFile = sFileFullName;
                }
                return sFileFullName;
            }
        }

        /// <summary>
        /// Set by doCheckMeta when the main script is a .uif file; doSetupUI then loads mUIFFile
        /// into the designer and RunUIAScript registers the UIFlow monitor.
        /// </summary>
        bool mbUIFlow = false;
        string mUIFFile = string.Empty;
        /// <summary>
        /// Reads header directives from the main script into the window's fields. Each directive
        /// word comes from the locale resources and is matched, upper-cased, against an upper-cased
        /// copy of the lines, while values are cut from the original lines so they keep their case.
        /// Every available locale is tried and each setting is taken from the first locale that
        /// finds it. FindCodeLine gets bounds 0 and 5 for autorun, 0 and 20 for tray icon, help,
        /// title and icon, and 0 and 100 for the workflow and dashboard blocks.
        /// </summary>
        private void doCheckMeta()
        {
            string sFileFullName = doFindMainScript();

            // With no main script nothing is read: no mode flag is set and the window keeps the
            // title and icon from its XAML.
            if (string.IsNullOrEmpty(sFileFullName))
            {
            }
            else
            {
                bool isUIFlowFileFormat = false;
                if (sFileFullName.ToLowerInvariant().EndsWith(".uif"))
                {
                    isUIFlowFileFormat = true;
                    mbUIFlow = true;
                    mUIFFile = sFileFullName;
                }
                // Dashboard items are cleared here, while workflow items are replaced by
                // doRefreshUI before this runs again.
                mDashboardItems.Clear();
                int iNotificationIconAt = -1;
                int iTitleAt = -1;
                int iIconAt = -1;
                int iHelpAt = -1;
                int iWorkflowStartAt = -1;
                string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
                string[] sScriptFileLines = cyrevan.script.common.ScriptUtils.ScriptFileToLines(sFileFullName);
                string[] sScriptFileLinesOriginal = cyrevan.script.common.ScriptUtils.ScriptFileToLines(sFileFullName);

                // Upper-casing makes directive matching case-insensitive; the original copy keeps
                // indexes aligned for cutting values.
                for (int iLine = 0; iLine < sScriptFileLines.Length; iLine++)
                {
                    sScriptFileLines[iLine] = sScriptFileLines[iLine].ToUpperInvariant();
                }
                foreach (string sLocaleId in locales)
                {
                    if (!mbAutoRun)
                    {
                        string sDirectiveAutorun = WPFResourceService.GetLocaleString(sLocaleId, "directive.autorun").ToUpperInvariant();
                        if (!string.IsNullOrEmpty(sDirectiveAutorun))
                        {
                            if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 5, sDirectiveAutorun, ref iNotificationIconAt))
                            {
                                mbAutoRun = true;
                            }
                        }
                    }
                    if (!mbNotifyIcon)
                    {
                        string sDirectiveNotificationIcon = WPFResourceService.GetLocaleString(sLocaleId, "directive.notifyicon").ToUpperInvariant();
                        if (!string.IsNullOrEmpty(sDirectiveNotificationIcon))
                        {
                            if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 20, sDirectiveNotificationIcon, ref iNotificationIconAt))
                            {
                                mbNotifyIcon = true;
                            }
                        }
                    }
                    if (string.IsNullOrEmpty(msHelp))
                    {
                        string sDirectiveHelp = WPFResourceService.GetLocaleString(sLocaleId, "directive.help").ToUpperInvariant();
                        if (!string.IsNullOrEmpty(sDirectiveHelp))
                        {
                            if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 20, sDirectiveHelp, ref iHelpAt))
                            {
                                // The value is the rest of the original line after the directive
                                // with one leading '=' and surrounding spaces removed: 'DIRECTIVE
                                // = guide.chm' gives 'guide.chm'.
                                string sLine = sScriptFileLinesOriginal[iHelpAt].Trim();
                                if (sLine.Length > sDirectiveHelp.Length)
                                {
                                    msHelp = sLine.Substring(sDirectiveHelp.Length).Trim().TrimStart(new char[] { '=' }).Trim();
                                }
                            }
                        }
                    }

                    if (string.IsNullOrEmpty(msTitle))
                    {
                        string sDirectiveTitle = WPFResourceService.GetLocaleString(sLocaleId, "directive.title").ToUpperInvariant();
                        if (!string.IsNullOrEmpty(sDirectiveTitle))
                        {
                            if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 20, sDirectiveTitle, ref iTitleAt))
                            {
                                string sLine = sScriptFileLinesOriginal[iTitleAt].Trim();
                                if (sLine.Length > sDirectiveTitle.Length)
                                {
                                    msTitle = sLine.Substring(sDirectiveTitle.Length).Trim().TrimStart(new char[] { '=' }).Trim();
                                }
                            }
                        }
                    }
                    if (string.IsNullOrEmpty(msIcon))
                    {
                        string sDirectiveIcon = WPFResourceService.GetLocaleString(sLocaleId, "directive.icon").ToUpperInvariant();
                        if (!string.IsNullOrEmpty(sDirectiveIcon))
                        {
                            if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 20, sDirectiveIcon, ref iIconAt))
                            {
                                string sLine = sScriptFileLinesOriginal[iIconAt].Trim();
                                if (sLine.Length > sDirectiveIcon.Length)
                                {
                                    // The icon name is lower-cased here; the constructor compares
                                    // file names ignoring case anyway.
                                    msIcon = sLine.Substring(sDirectiveIcon.Length).Trim().TrimStart(new char[] { '=' }).Trim().ToLowerInvariant();
                                }
                            }
                        }
                    }

                    if (!mbWorkflow)
                    {
                        string sDirectiveWorkflow = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow").ToUpperInvariant();
                        // Once the workflow directive is found, every later non-empty, non-comment
                        // line is tested against the step directives; lines matching none are
                        // skipped, so ordinary script code may sit between step lines.
                        if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 100, sDirectiveWorkflow, ref iWorkflowStartAt))
                        {
                            mbWorkflow = true;
                            string sDirectiveWorkflowStart = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.start").ToUpperInvariant();
                            string sDirectiveWorkflowProcess = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.process").ToUpperInvariant();

                            string sDirectiveWorkflowDecisionTrue = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.decision.true").ToUpperInvariant();
                            string sDirectiveWorkflowDecisionFalse = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.decision.false").ToUpperInvariant();
                            string sDirectiveWorkflowDecisionYes = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.decision.yes").ToUpperInvariant();
                            string sDirectiveWorkflowDecisionNo = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.decision.no").ToUpperInvariant();

                            string sDirectiveWorkflowDecision = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.decision").ToUpperInvariant();
                            string sDirectiveWorkflowLoop = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.loop").ToUpperInvariant();

                            string sDirectiveWorkflowEnd = WPFResourceService.GetLocaleString(sLocaleId, "directive.workflow.end").ToUpperInvariant();
                            // Lines up to iAtAfter are skipped; starting just before the block
                            // start skips nothing, and nothing in this loop moves it.
                            int iAtAfter = iWorkflowStartAt - 1;
                            for (int iLine = iWorkflowStartAt; iLine < sScriptFileLines.Length; iLine++)
                            {
                                if (iLine <= iAtAfter)//Ignore "wfi.start wfi.middle wfi.end in same line!" next loop
                                {
                                    continue;
                                }
                                string sLine = sScriptFileLines[iLine].Trim();
                                if (string.IsNullOrEmpty(sLine)) continue;
                                if (sLine.StartsWith("#") && sLine.Length > 1 && char.IsWhiteSpace(sLine[1])) continue;//# is comment! We always process "#" as an directive option!

                                // These are prefix tests, so order matters: the true, yes, false
                                // and no outcomes are tested before the plain decision directive,
                                // which is a prefix of each of them, as
                                // 'UIA_WORKFLOW.DECISION.TRUE' also starts with
                                // 'UIA_WORKFLOW.DECISION'.
                                if (sLine.StartsWith(sDirectiveWorkflowStart))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_start);
                                    // The name is whatever follows the directive on the original
                                    // line, e.g. 'UIA_WORKFLOW.PROCESS Login' names the step
                                    // 'Login'; without a value the last dot-separated part of the
                                    // directive becomes the name.
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowStart.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        //UIA_WORKFLOW.START  : 要保留使用英文缺省
                                        wfi.name = sDirectiveWorkflowStart.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    // Start and end shapes are 36 by 36; process, decision and
                                    // loop shapes are 100 by 60, as wide as the layout column, so
                                    // they sit at its left edge.
                                    wfi.width = 36;
                                    wfi.height = 36;
                                    wfi.enterAnimation = "enterStart";
                                    wfi.exitAnimation = "exitStart";
                                    mWorkflowItems.Add(wfi);//must first is START and have to be!
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowProcess))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_process);

                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowProcess.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        //UIA_WORKFLOW.PROCESS  : 要保留使用英文缺省
                                        wfi.name = sDirectiveWorkflowProcess.Split(new char[] { '.' }).LastOrDefault();
                                    }

                                    wfi.width = 100;
                                    wfi.height = 60;
                                    wfi.enterAnimation = "enterProcess";
                                    wfi.exitAnimation = "exitProcess";
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowDecisionTrue))
                                {
                                    // Outcome markers get neither size nor animation; their name
                                    // is the step they lead to, looked up later by FindNextItem.
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_decision_true);
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowDecisionTrue.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        //UIA_WORKFLOW.DECISION.TRUE  : 要保留使用英文缺省, 后面以此类推！
                                        wfi.name = sDirectiveWorkflowDecisionTrue.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowDecisionYes))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_decision_yes);
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowDecisionYes.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        wfi.name = sDirectiveWorkflowDecisionYes.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowDecisionFalse))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_decision_false);
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowDecisionFalse.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        wfi.name = sDirectiveWorkflowDecisionFalse.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowDecisionNo))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_decision_no);
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowDecisionNo.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        wfi.name = sDirectiveWorkflowDecisionNo.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowDecision))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_decision);
                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowDecision.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        wfi.name = sDirectiveWorkflowDecision.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    wfi.width = 100;
                                    wfi.height = 60;
                                    wfi.enterAnimation = "enterProcess";
                                    wfi.exitAnimation = "exitProcess";
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowLoop))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_loop);

                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowLoop.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        wfi.name = sDirectiveWorkflowLoop.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    wfi.width = 100;
                                    wfi.height = 60;
                                    wfi.enterAnimation = "enterProcess";
                                    wfi.exitAnimation = "exitProcess";
                                    mWorkflowItems.Add(wfi);
                                }
                                else if (sLine.StartsWith(sDirectiveWorkflowEnd))
                                {
                                    WorkflowItem wfi = new WorkflowItem(workflow_item_type_end);

                                    string sDirectiveValue = sScriptFileLinesOriginal[iLine].Trim().Substring(sDirectiveWorkflowEnd.Length).Trim();
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        wfi.name = sDirectiveValue;
                                    }
                                    else
                                    {
                                        //UIA_WORKFLOW.END  : 要保留使用英文缺省
                                        wfi.name = sDirectiveWorkflowEnd.Split(new char[] { '.' }).LastOrDefault();
                                    }
                                    wfi.width = 36;
                                    wfi.height = 36;
                                    wfi.enterAnimation = "enterEnd";
                                    wfi.exitAnimation = "exitEnd";
                                    mWorkflowItems.Add(wfi);
                                }
                            }
                        }
                    }

                    // The dashboard is parsed only when no locale found a workflow, and only once;
                    // its block start reuses iWorkflowStartAt as the found index.
                    if (!mbWorkflow && !mbDashboard)
                    {
                        string sDirectiveDashboard = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard").ToUpperInvariant();
                        if (cyrevan.script.common.ScriptUtils.FindCodeLine(sScriptFileLines, 0, 100, sDirectiveDashboard, ref iWorkflowStartAt))
                        {
                            mbDashboard = true;
                            string sDirectiveDashboardTabStart = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.tab.start").ToUpperInvariant();
                            string sDirectiveDashboardTabEnd = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.tab.end").ToUpperInvariant();
                            string sDirectiveDashboardTabItemStart = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.tabitem.start").ToUpperInvariant();
                            string sDirectiveDashboardTabItemEnd = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.tabitem.end").ToUpperInvariant();

                            string sDirectiveDashboardButton = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.button").ToUpperInvariant();
                            string sDirectiveDashboardSeparator = WPFResourceService.GetLocaleString(sLocaleId, "directive.dashboard.separator").ToUpperInvariant();

                            int iAtAfter = iWorkflowStartAt - 1;
                            for (int iLine = iWorkflowStartAt; iLine < sScriptFileLines.Length; iLine++)
                            {
                                if (iLine <= iAtAfter)//Ignore "wfi.start wfi.middle wfi.end in same line!" next loop
                                {
                                    continue;
                                }
                                string sLine = sScriptFileLines[iLine].Trim();
                                if (string.IsNullOrEmpty(sLine)) continue;
                                if (sLine.StartsWith("#") && sLine.Length > 1 && char.IsWhiteSpace(sLine[1])) continue;//# is comment! We always process "#" as an directive option!

                                // Separator, button and tab start are tested in this order against
                                // the upper-cased line; other lines in the block are skipped.
                                if (sLine.StartsWith(sDirectiveDashboardSeparator))
                                {
                                    DashboardItem dbi = new DashboardItem();
                                    dbi.type = "separator";

                                    mDashboardItems.Add(dbi);
                                }
                                else if (sLine.StartsWith(sDirectiveDashboardButton))
                                {
                                    // Button syntax is 'name, command, hotkey-or-tooltip,
                                    // hotkey-or-tooltip', split by ScriptSplit2. A name alone also
                                    // serves as the command. A one-character third or fourth field
                                    // is a hotkey and a longer one a tooltip, so 'Build,
                                    // build.uia, B, Compile all' gives hotkey B and tooltip
                                    // 'Compile all'.
                                    string sOriginalLine = sScriptFileLinesOriginal[iLine].Trim();
                                    string sDirectiveValue = string.Empty;
                                    if (sOriginalLine.Length > sDirectiveDashboardButton.Length)
                                    {
                                        sDirectiveValue = sOriginalLine.Substring(sDirectiveDashboardButton.Length).Trim();
                                    }
                                    if (!string.IsNullOrEmpty(sDirectiveValue))
                                    {
                                        string[] args = cyrevan.script.common.ScriptUtils.ScriptSplit2(sDirectiveValue, ",");
                                        if (args.Length > 0)
                                        {
                                            DashboardItem dbi = new DashboardItem();
                                            dbi.type = "button";
                                            dbi.name = args[0].Trim();

                                            string sActionCommand = args[0].Trim();
                                            if (args.Length > 1)
                                            {
                                                sActionCommand = args[1].Trim();
                                            }
                                            string sActionParameter = string.Empty;
                                            // A command starting with '#' is compared, ignoring
                                            // case, with every locale's words for close, minimize,
                                            // about, help, abort, view script and refresh UI, and
                                            // replaced by the fixed token doSetUpItemsControl
                                            // switches on, with a localized description as
                                            // tooltip. For help the third field is the help file,
                                            // so 'Help, #help, guide.chm' becomes '#HELP
                                            // guide.chm', and that field also overrides the
                                            // tooltip below. A '#' word matching no locale stays
                                            // as written and is run as a script.
                                            if (sActionCommand.StartsWith("#"))//UIA_DASHBOARD.BUTTON directive to special feature!
                                            {
                                                foreach (string sLocaleId2 in locales)
                                                {
                                                    if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2,"directive.close").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#CLOSE";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.close.description");
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.minimize").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#MINIMIZE";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.minimize.description");
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.about").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#ABOUT";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.about.description");
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.help").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#HELP";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.help.description");
                                                        if (args.Length > 2)
                                                        {
                                                            sActionParameter = args[2].Trim();
                                                        }
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.abort").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#ABORT";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.abort.description");
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.viewscript").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#VIEWSCRIPT";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.viewscript.description");
                                                    }
                                                    else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.refreshui").ToUpperInvariant()))
                                                    {
                                                        sActionCommand = "#REFRESHUI";
                                                        dbi.tooltip = WPFResourceService.GetUIString("directive.refreshui.description");
                                                    }
                                                }
                                            }
                                            // Without a help file, a '{...}' block is split off as
                                            // the parameter, braces included. If ScriptIndexOfOp
                                            // finds '{' at 6 and ScriptLastIndexOfOp2 finds '}' at
                                            // 10 in 'report{a:1}', the command is 'report' and the
                                            // parameter '{a:1}'. Without a complete pair the whole
                                            // text is the command.
                                            if (string.IsNullOrEmpty(sActionParameter))
                                            {
                                                int iBracketBegin = cyrevan.script.common.ScriptUtils.ScriptIndexOfOp(sActionCommand, '{', 0);
                                                int iBracketEnd = -1;
                                                if (iBracketBegin != -1)
                                                {
                                                    iBracketEnd = cyrevan.script.common.ScriptUtils.ScriptLastIndexOfOp2(sActionCommand, "}", 0);
                                                }
                                                if (iBracketBegin != -1 && iBracketEnd != -1 && iBracketEnd > iBracketBegin)
                                                {
                                                    dbi.actionCommand = sActionCommand.Substring(0, iBracketBegin);
                                                    dbi.actionParameter = sActionCommand.Substring(iBracketBegin, iBracketEnd - iBracketBegin + 1);
                                                }
                                                else
                                                {
                                                    dbi.actionCommand = sActionCommand;
                                                }
                                            }
                                            else
                                            {
                                                dbi.actionCommand = sActionCommand + " " + sActionParameter;
                                            }
                                            // The item is added before its hotkey and tooltip are
                                            // filled; it is a reference, so the assignments below
                                            // still reach the stored entry.
                                            mDashboardItems.Add(dbi);
                                            if (args.Length > 2)
                                            {
                                                //string-empty tooltip
                                                string sHotKeyOrTooltip = args[2].Trim();
                                                if (sHotKeyOrTooltip.Length == 1)
                                                {
                                                    dbi.hotkey = sHotKeyOrTooltip;
                                                }
                                                else if (sHotKeyOrTooltip.Length > 1)
                                                {
                                                    dbi.tooltip = sHotKeyOrTooltip;
                                                }
                                                if (args.Length > 3)
                                                {
                                                    string sHotKeyOrTooltip2 = args[3].Trim();
                                                    if (sHotKeyOrTooltip2.Length == 1)
                                                    {
                                                        dbi.hotkey = sHotKeyOrTooltip2;
                                                    }
                                                    else if (sHotKeyOrTooltip2.Length > 1)
                                                    {
                                                        dbi.tooltip = sHotKeyOrTooltip2;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                else if (sLine.StartsWith(sDirectiveDashboardTabStart))
                                {
                                    // A tab block runs from the tab start to the first tab end
                                    // after it, and iAtAfter moves to that end so the outer loop
                                    // skips the whole block. Without a tab end, endBeginAt stays
                                    // -1: the tab gets no items and the lines after it are read
                                    // again as top-level entries.
                                    int beginAt = iLine;
                                    int endBeginAt = -1;

                                    for (int i = iLine + 1; i < sScriptFileLines.Length; i++)
                                    {
                                        string sLine2 = sScriptFileLines[i].Trim();
                                        if (sLine2.StartsWith(sDirectiveDashboardTabEnd))
                                        {
                                            iAtAfter = i;//Ignore "wfi.start wfi.middle wfi.end in same line!" next loop
                                            endBeginAt = i;
                                            break;
                                        }
                                    }
                                    DashboardItem dbi = new DashboardItem();
                                    dbi.type = "tab";

                                    string sOriginalLine = sScriptFileLinesOriginal[iLine].Trim();
                                    if (sOriginalLine.Length > sDirectiveDashboardTabStart.Length)
                                    {
                                        string sDirectiveValue = sOriginalLine.Substring(sDirectiveDashboardTabStart.Length).Trim();
                                        if (!string.IsNullOrEmpty(sDirectiveValue))
                                        {
                                            dbi.name = sDirectiveValue;
                                        }
                                    }
                                    mDashboardItems.Add(dbi);
                                    // Inside the tab, each tab item start pairs with the next tab
                                    // item end before the tab end, and iItemAtAfter moves past it
                                    // so those lines are not scanned again. A tab item start
                                    // without an end adds nothing.
                                    int iItemAtAfter = beginAt;
                                    for (int i = beginAt + 1; i < endBeginAt; i++)
                                    {
                                        if (i <= iItemAtAfter)//Ignore lines of the tab item already processed
                                        {
                                            continue;
                                        }
                                        int tabitemBegin = -1;
                                        int tabitemEnd = -1;

                                        string sLine2 = sScriptFileLines[i].Trim();
                                        if (sLine2.StartsWith(sDirectiveDashboardTabItemStart))
                                        {
                                            tabitemBegin = i;

                                            for (int j = tabitemBegin + 1; j < endBeginAt; j++)
                                            {
                                                string sLine3 = sScriptFileLines[j].Trim();
                                                if (sLine3.StartsWith(sDirectiveDashboardTabItemEnd))
                                                {
                                                    tabitemEnd = j;
                                                    iItemAtAfter = tabitemEnd;
                                                    DashboardItem dbitem = new DashboardItem();
                                                    dbitem.type = "tabitem";

                                                    string sOriginalLine2 = sScriptFileLinesOriginal[tabitemBegin].Trim();
                                                    if (sOriginalLine2.Length > sDirectiveDashboardTabItemStart.Length)
                                                    {
                                                        string sDirectiveValue = sOriginalLine2.Substring(sDirectiveDashboardTabItemStart.Length).Trim();
                                                        if (!string.IsNullOrEmpty(sDirectiveValue))
                                                        {
                                                            // Plain comma split without trimming: the first
                                                            // field is the tab header, the second its tooltip.
                                                            string[] args = sDirectiveValue.Split(new char[] { ',' });
                                                                dbitem.name = args[0];
                                                                if (args.Length > 1) dbitem.tooltip = args[1];
                                                        }
                                                    }
                                                    dbi.children.Add(dbitem);
                                                    //item content
                                                    for (int k = tabitemBegin + 1; k < tabitemEnd; k++)
                                                    {
                                                        // Lines inside a tab item: blank lines and '#'
                                                        // comments are skipped, separators are added, and
                                                        // any other line is read as a button by dropping as
                                                        // many leading characters as the button directive
                                                        // has. Unlike top-level buttons, a command field is
                                                        // required here.
                                                        string sBaseLine = sScriptFileLinesOriginal[k].Trim();
                                                        if (string.IsNullOrEmpty(sBaseLine))
                                                        {
                                                            continue;
                                                        }
                                                        else
                                                        {
                                                            if (sBaseLine.StartsWith("#") && sBaseLine.Length > 1 && char.IsWhiteSpace(sBaseLine[1])) continue;
                                                            string sLine4 = sScriptFileLines[k].Trim();

                                                            if (sLine4.ToUpperInvariant().StartsWith(sDirectiveDashboardSeparator))
                                                            {
                                                                DashboardItem dbi2 = new DashboardItem();
                                                                dbi2.type = "separator";

                                                                dbitem.children.Add(dbi2);
                                                            }
                                                            else
                                                            {
                                                                string sDirectiveValue = string.Empty;
                                                                if (sBaseLine.Length > sDirectiveDashboardButton.Length)
                                                                {
                                                                    sDirectiveValue = sBaseLine.Substring(sDirectiveDashboardButton.Length).Trim();
                                                                }
                                                                if (!string.IsNullOrEmpty(sDirectiveValue))
                                                                {
                                                                    string[] args = cyrevan.script.common.ScriptUtils.ScriptSplit2(sDirectiveValue, ",");
                                                                    if (args.Length > 1)
                                                                    {
                                                                        DashboardItem dbi2 = new DashboardItem();
                                                                        dbi2.type = "button";
                                                                        dbi2.name = args[0].Trim(); //UIA_DASHBOARD.BUTTON: name={New Start}, New-Start.bat, F7
                                                                        string sActionCommand = args[1].Trim();
                                                                        string sActionParameter = string.Empty;
                                                                        if (sActionCommand.StartsWith("#"))//UIA_DASHBOARD.BUTTON directive to special feature!
                                                                        {
                                                                            foreach (string sLocaleId2 in locales)
                                                                            {
                                                                                if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.close").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#CLOSE";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.close.description");
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.minimize").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#MINIMIZE";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.minimize.description");
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.about").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#ABOUT";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.about.description");
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.help").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#HELP";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.help.description");
                                                                                    if (args.Length > 2)
                                                                                    {
                                                                                        sActionParameter = args[2].Trim();
                                                                                    }
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.abort").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#ABORT";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.abort.description");
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.viewscript").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#VIEWSCRIPT";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.viewscript.description");
                                                                                }
                                                                                else if (sActionCommand.ToUpperInvariant().Equals(WPFResourceService.GetLocaleString(sLocaleId2, "directive.refreshui").ToUpperInvariant()))
                                                                                {
                                                                                    sActionCommand = "#REFRESHUI";
                                                                                    dbi2.tooltip = WPFResourceService.GetUIString("directive.refreshui.description");
                                                                                }
                                                                            }
                                                                        }
                                                                        if (string.IsNullOrEmpty(sActionParameter))
                                                                        {
                                                                            int iBracketBegin = cyrevan.script.common.ScriptUtils.ScriptIndexOfOp(sActionCommand, '{', 0);
                                                                            int iBracketEnd = -1;
                                                                            if (iBracketBegin != -1)
                                                                            {
                                                                                iBracketEnd = cyrevan.script.common.ScriptUtils.ScriptLastIndexOfOp2(sActionCommand, "}", 0);
                                                                            }
                                                                            if (iBracketBegin != -1 && iBracketEnd != -1 && iBracketEnd > iBracketBegin)
                                                                            {
                                                                                dbi2.actionCommand = sActionCommand.Substring(0, iBracketBegin);
                                                                                dbi2.actionParameter = sActionCommand.Substring(iBracketBegin, iBracketEnd - iBracketBegin + 1);
                                                                            }
                                                                            else
                                                                            {
                                                                                dbi2.actionCommand = sActionCommand;
                                                                            }
                                                                        }
                                                                        else
                                                                        {
                                                                            dbi2.actionCommand = sActionCommand + " " + sActionParameter;
                                                                        }
                                                                        dbitem.children.Add(dbi2);
                                                                        if (args.Length > 2)
                                                                        {
                                                                            //string-empty tooltip
                                                                            string sHotKeyOrTooltip = args[2].Trim();
                                                                            if (sHotKeyOrTooltip.Length == 1)
                                                                            {
                                                                                dbi2.hotkey = sHotKeyOrTooltip;
                                                                            }
                                                                            else if (sHotKeyOrTooltip.Length > 1)
                                                                            {
                                                                                dbi2.tooltip = sHotKeyOrTooltip;
                                                                            }
                                                                            if (args.Length > 3)
                                                                            {
                                                                                string sHotKeyOrTooltip2 = args[3].Trim();
                                                                                if (sHotKeyOrTooltip2.Length == 1)
                                                                                {
                                                                                    dbi2.hotkey = sHotKeyOrTooltip2;
                                                                                }
                                                                                else if (sHotKeyOrTooltip2.Length > 1)
                                                                                {
                                                                                    dbi2.tooltip = sHotKeyOrTooltip2;
                                                                                }
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    // Only the first tab item end after the start closes
                                                    // the item, so the search stops here.
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // Title fallbacks: the product name directive, then the shortcut name directive,
                // both found anywhere in the file by parseDirectiveValue, then the application
                // name.
                if (string.IsNullOrEmpty(msTitle))
                {
                    msTitle = parseDirectiveValue(sScriptFileLinesOriginal, "directive.productname");
                }
                if (string.IsNullOrEmpty(msTitle))
                {
                    msTitle = parseDirectiveValue(sScriptFileLinesOriginal, "directive.shortcutname");
                }
                if (string.IsNullOrEmpty(msTitle))
                {
                    msTitle = cyrevan.script.common.MeUtils.AppName();
                }
            }
        }

        /// <summary>
        /// Runs the main .uia script through ScriptExecutor with the same search order as
        /// doFindMainScript, minus .uif files: the localized main name next to the executable,
        /// then, from bin, the same name in ..\Scripts, then the only or first .uia there. When
        /// nothing is found, nothing runs and no message is shown.
        /// </summary>
        private void doRunUIAScript()
        {
            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);
            string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
            //第一次查找主脚本，要求当前目录！
            System.IO.FileInfo[] fileInfoArr = null;
            foreach (string sLocaleId in locales)
            {
                //没有优先次序，找到就停止
                string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                fileInfoArr = dirInfo.GetFiles(sLocalMainScriptFile);
                if (fileInfoArr != null && fileInfoArr.Length > 0)
                {
                    string sScriptFile = fileInfoArr[0].FullName;
                    cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sScriptFile, false);
                    return;
                }
            }
            if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
            {
                string sScriptsDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                if (System.IO.Directory.Exists(sScriptsDirectory))
                {
                    System.IO.DirectoryInfo scriptsDirInfo = new System.IO.DirectoryInfo(sScriptsDirectory);
                    System.IO.FileInfo[] scriptFileInfoArr = null;
                    foreach (string sLocaleId in locales)
                    {
                        //没有优先次序，找到就停止
                        string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                        scriptFileInfoArr = scriptsDirInfo.GetFiles(sLocalMainScriptFile);
                        if (scriptFileInfoArr != null && scriptFileInfoArr.Length > 0)
                        {
                            string sScriptFile = scriptFileInfoArr[0].FullName;
                            cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sScriptFile, false);
                            return;
                        }
                    }
                    scriptFileInfoArr = scriptsDirInfo.GetFiles("*.uia");
                    if (scriptFileInfoArr != null && scriptFileInfoArr.Length == 1)
                    {
                        string sScriptFile = scriptFileInfoArr[0].FullName;
                        cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sScriptFile, false);
                        return;
                    }
                    if (scriptFileInfoArr != null && scriptFileInfoArr.Length > 1)
                    {
                        //如果有多个UIA脚本，则启动第一个
                        string sScriptFile = scriptFileInfoArr[0].FullName;
                        cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sScriptFile, false);
                    }
                }
            }
        }
        /// <summary>
        /// Same search as doRunUIAScript, but opens the found script in Notepad; the path is
        /// wrapped in quotes so folders with spaces stay one argument.
        /// </summary>
        private void doViewUIAScript()
        {
            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);
            string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
            //第一次查找主脚本，要求当前目录！
            System.IO.FileInfo[] fileInfoArr = null;
            foreach (string sLocaleId in locales)
            {
                string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                fileInfoArr = dirInfo.GetFiles(sLocalMainScriptFile);
                if (fileInfoArr != null && fileInfoArr.Length > 0)
                {
                    string sScriptFile = fileInfoArr[0].FullName;
                    ConsoleUtils.ShellStartApplication("C:\\Windows\\notepad.exe \"" + sScriptFile + "\"");
                    return;
                }
            }
            if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
            {
                string sScriptsDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                if (System.IO.Directory.Exists(sScriptsDirectory))
                {
                    System.IO.DirectoryInfo scriptsDirInfo = new System.IO.DirectoryInfo(sScriptsDirectory);
                    System.IO.FileInfo[] scriptFileInfoArr = null;
                    foreach (string sLocaleId in locales)
                    {
                        //没有优先次序，找到就停止
                        string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                        scriptFileInfoArr = scriptsDirInfo.GetFiles(sLocalMainScriptFile);
                        if (scriptFileInfoArr != null && scriptFileInfoArr.Length > 0)
                        {
                            string sScriptFile = scriptFileInfoArr[0].FullName;
                            ConsoleUtils.ShellStartApplication("C:\\Windows\\notepad.exe \"" + sScriptFile + "\"");
                            return;
                        }
                    }
                    scriptFileInfoArr = scriptsDirInfo.GetFiles("*.uia");
                    if (scriptFileInfoArr != null && scriptFileInfoArr.Length == 1)
                    {
                        string sScriptFile = scriptFileInfoArr[0].FullName;
                        ConsoleUtils.ShellStartApplication("C:\\Windows\\notepad.exe \"" + sScriptFile + "\"");
                        return;
                    }
                    if (scriptFileInfoArr != null && scriptFileInfoArr.Length > 1)
                    {
                        //如果有多个UIA脚本，则打开第一个
                        string sScriptFile = scriptFileInfoArr[0].FullName;
                        ConsoleUtils.ShellStartApplication("C:\\Windows\\notepad.exe \"" + sScriptFile + "\"");
                    }
                }
            }
        }
        /// <summary>
        /// If a main script sits next to the executable, Explorer shows it selected in its folder.
        /// Otherwise the parent's "Scripts" folder is opened when it exists, even if the executable
        /// is not in "bin".
        /// </summary>
        private void doOpenUIAScriptFolder()
        {
            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);
            string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();
            //第一次查找主脚本，要求当前目录！
            System.IO.FileInfo[] fileInfoArr = null;
            foreach (string sLocaleId in locales)
            {
                string sLocalMainScriptFile = WPFResourceService.GetLocaleString(sLocaleId, "msg.main").ToLowerInvariant() + ".uia";
                fileInfoArr = dirInfo.GetFiles(sLocalMainScriptFile);
                if (fileInfoArr != null && fileInfoArr.Length > 0)
                {
                    string sScriptFile = fileInfoArr[0].FullName;
                    // '/select,' makes Explorer open the script's folder with the file
                    // highlighted; the quotes keep paths with spaces intact.
                    System.Diagnostics.Process.Start("explorer", "/select,\"" + sScriptFile + "\"");
                    return;
                }
            }
            // Unlike the run and view searches, this fallback does not require the executable
            // folder to be named bin.
            string sScriptsDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
            if (System.IO.Directory.Exists(sScriptsDirectory))
            {
                System.Diagnostics.Process.Start("explorer", "/open,\"" + sScriptsDirectory + "\"");
            }
        }

        /// <summary>
        /// Resolves a dashboard command to a script path the same way doRunUIACommandScript does,
        /// without running it, for the generated tooltip. A relative name is taken from ..\Scripts
        /// when the executable is in bin and that folder exists, else from the executable folder. A
        /// name without extension gets '.uia' unless a file with the bare name exists. Example:
        /// 'deploy' gives ..\Scripts\deploy.uia if it exists, else an empty string.
        /// </summary>
        private string FindCommandScriptFile(string sCommand)
        {
            if (string.IsNullOrWhiteSpace(sCommand)) return string.Empty;

            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);

            if (!System.IO.Path.IsPathRooted(sCommand))
            {
                string sDir = sDirectory;
                if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                {
                    if (System.IO.Directory.Exists(System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts")))
                    {
                        sDir = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                    }
                }
                sCommand = System.IO.Path.Combine(sDir, sCommand);
            }

            if (!System.IO.Path.HasExtension(sCommand))
            {
                if (!System.IO.File.Exists(sCommand)) sCommand = sCommand + ".uia";
            }

            if (!System.IO.File.Exists(sCommand))
            {
                return string.Empty;
            }
            else
            {
                return sCommand;
            }

        }

        /// <summary>
        /// Resolves the command like FindCommandScriptFile, then runs the script. A parameter that
        /// JsonObjectBracketed accepts is parsed and passed to ExecuteScriptJsonFile; any other
        /// parameter is not passed and the script runs plainly. A command that resolves to no file
        /// does nothing.
        /// </summary>
        private void doRunUIACommandScript(string sCommand, string sParams)
        {
            if (string.IsNullOrWhiteSpace(sCommand))
            {
                return;
            }
            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);

            if (!System.IO.Path.IsPathRooted(sCommand))
            {
                string sDir = sDirectory;
                if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                {
                    if (System.IO.Directory.Exists(System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts")))
                    {
                        sDir = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                    }
                }
                sCommand = System.IO.Path.Combine(sDir, sCommand);
            }

            if (!System.IO.Path.HasExtension(sCommand))
            {
                if (!System.IO.File.Exists(sCommand)) sCommand = sCommand + ".uia";
            }

            if (!System.IO.File.Exists(sCommand)) return;

            if (string.IsNullOrEmpty(sParams))
            {
                cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sCommand, false);
            }
            else
            {
                if (cyrevan.script.common.ScriptUtils.JsonObjectBracketed(sParams))
                {
                    cyrevan.script.common.JsonObject jsonParam = cyrevan.script.common.JsonObject.ParseJson(sParams);
                    cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptJsonFile(jsonParam, sCommand, false);
                }
                else
                {
                    cyrevan.script.common.Result result = cyrevan.script.ScriptExecutor.ExecuteScriptFile(sCommand, false);
                }
            }
        }

        /// <summary>
        /// Dragging with the left button on any part of the window that does not handle the press
        /// moves the window; DragMove throws unless the left button is down, hence the check.
        /// </summary>
        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        /// <summary>
        /// ProcessWait runs first; the run is then queued on the dispatcher, so this click handler
        /// returns before the script starts.
        /// </summary>
        private void miRunScript_Click(object sender, RoutedEventArgs e)
        {
            InputUtils.ProcessWait();
            this.Dispatcher.BeginInvoke(new Action(RunUIAScript), System.Windows.Threading.DispatcherPriority.Normal);
        } 

        /// <summary>
        /// Writes the enum name, e.g. 'TopRight', to botdockstate.cfg in the application's config
        /// folder, creating the folder when needed.
        /// </summary>
        private void SaveBotDockState()
        {
            string sApplicationConfigurationDirectory = cyrevan.script.common.MeUtils.AppConfigDirectory();
            if (!System.IO.Directory.Exists(sApplicationConfigurationDirectory)) System.IO.Directory.CreateDirectory(sApplicationConfigurationDirectory);
            if (System.IO.Directory.Exists(sApplicationConfigurationDirectory))
            {
                string sCfgFile = System.IO.Path.Combine(sApplicationConfigurationDirectory, "botdockstate.cfg");
                System.IO.File.WriteAllText(sCfgFile, mBotDockState.ToString());
            }
        }

        /// <summary>
        /// Reads the saved position back; a missing file, empty text or text that does not parse
        /// gives None, and a numeric text parses as the enum value. The config folder is created as
        /// a side effect.
        /// </summary>
        private BotDockState RetrieveBotDockState()
        {
            string sApplicationConfigurationDirectory = cyrevan.script.common.MeUtils.AppConfigDirectory();
            if (!System.IO.Directory.Exists(sApplicationConfigurationDirectory)) System.IO.Directory.CreateDirectory(sApplicationConfigurationDirectory);
            if (System.IO.Directory.Exists(sApplicationConfigurationDirectory))
            {
                string sCfgFile = System.IO.Path.Combine(sApplicationConfigurationDirectory, "botdockstate.cfg");
                if (System.IO.File.Exists(sCfgFile))
                {
                    string sBotDockStateId = System.IO.File.ReadAllText(sCfgFile);
                    if (!string.IsNullOrEmpty(sBotDockStateId))
                    {
                        BotDockState bds = BotDockState.None;
                        if (Enum.TryParse<BotDockState>(sBotDockStateId, out bds)) return bds;
                    }
                }
            }
            return BotDockState.None;
        }
        /// <summary>
        /// Every dock menu item follows the same order: move the window, remember the choice in
        /// mBotDockState, then save it so the next start or refresh restores it.
        /// </summary>
        private void miDockToCenter_Click(object sender, RoutedEventArgs e)
        {
            doDockToCenter();
            mBotDockState = BotDockState.Center;
            SaveBotDockState();
        }
        /// <summary>
        /// Positions are computed from the work area's width and height only. Example: a 1920 by
        /// 1040 work area and a 300 by 200 window give Left 810 and Top 420.
        /// </summary>
        private void doDockToCenter()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = (workArea.Width - this.Width) / 2;
            this.Top = (workArea.Height - this.Height) / 2;
        }

        private void miDockToLeft_Click(object sender, RoutedEventArgs e)
        {
            doDockToLeft();
            mBotDockState = BotDockState.Left;
            SaveBotDockState();
        }

        /// <summary>
        /// Left edge, vertically centered: with the example sizes Left 0 and Top (1040 - 200) / 2 =
        /// 420.
        /// </summary>
        private void doDockToLeft()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = 0;
            this.Top = (workArea.Height - this.Height) / 2;
        }

        private void miDockToRight_Click(object sender, RoutedEventArgs e)
        {
            doDockToRight();
            mBotDockState = BotDockState.Right;
            SaveBotDockState();
        }

        /// <summary>
        /// Right edge: Left = work area width minus window width, e.g. 1920 - 300 = 1620,
        /// vertically centered.
        /// </summary>
        private void doDockToRight()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = workArea.Width - this.Width;
            this.Top = (workArea.Height - this.Height) / 2;
        }

        private void miDockToTop_Click(object sender, RoutedEventArgs e)
        {
            doDockToTop();
            mBotDockState = BotDockState.Top;
            SaveBotDockState();
        }

        /// <summary>
        /// Top edge, horizontally centered: Left (1920 - 300) / 2 = 810, Top 0.
        /// </summary>
        private void doDockToTop()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = (workArea.Width - this.Width) / 2;
            this.Top = 0;
        }

        private void miDockToBottom_Click(object sender, RoutedEventArgs e)
        {
            doDockToBottom();
            mBotDockState = BotDockState.Bottom;
            SaveBotDockState();
        }

        /// <summary>
        /// Bottom edge: Top = work area height minus window height, e.g. 1040 - 200 = 840,
        /// horizontally centered.
        /// </summary>
        private void doDockToBottom()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = (workArea.Width - this.Width) / 2;
            this.Top = workArea.Height - this.Height;
        }

        private void miDockToBottomRight_Click(object sender, RoutedEventArgs e)
        {
            doDockToBottomRight();
            mBotDockState = BotDockState.BottomRight;
            SaveBotDockState();
        }
        /// <summary>
        /// Bottom-right corner combines the right and bottom formulas: Left 1620, Top 840 with the
        /// example sizes.
        /// </summary>
        private void doDockToBottomRight()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = workArea.Width - this.Width;
            this.Top = workArea.Height - this.Height;
        }

        private void miDockToBottomLeft_Click(object sender, RoutedEventArgs e)
        {
            doDockToBottomLeft();
            mBotDockState = BotDockState.BottomLeft;
            SaveBotDockState();
        }
        /// <summary>
        /// Bottom-left corner: Left 0, Top 840 with the example sizes.
        /// </summary>
        private void doDockToBottomLeft()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = 0;
            this.Top = workArea.Height - this.Height;
        }
        private void miDockToTopRight_Click(object sender, RoutedEventArgs e)
        {
            doDockToTopRight();
            mBotDockState = BotDockState.TopRight;
            SaveBotDockState();
        }
        /// <summary>
        /// Top-right corner: Left 1620, Top 0 with the example sizes.
        /// </summary>
        private void doDockToTopRight()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = workArea.Width - this.Width;
            this.Top = 0;
        }

        private void miDockToTopLeft_Click(object sender, RoutedEventArgs e)
        {
            doDockToTopLeft();
            mBotDockState = BotDockState.TopLeft;
            SaveBotDockState();
        }

        /// <summary>
        /// Top-left corner of the work area origin.
        /// </summary>
        private void doDockToTopLeft()
        {
            System.Windows.Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = 0;
            this.Top = 0;
        }
        private void miViewScript_Click(object sender, RoutedEventArgs e)
        {
            ViewUIAScript();
        }

        private void miOpenScriptFolder_Click(object sender, RoutedEventArgs e)
        {
            doOpenUIAScriptFolder();
        }



        /// <summary>
        /// Turns on edit mode once: hides its own menu item, and in workflow mode makes every shape
        /// and connection modifiable. From then on a click on Start no longer runs the script.
        /// doRefreshUI turns the mode off and shows the menu item again.
        /// </summary>
        private void miAllowModifyUI_Click(object sender, RoutedEventArgs e)
        {
            if (!DashboardModifiable)
            {
                DashboardModifiable = true;
                miAllowModifyUI.Visibility = System.Windows.Visibility.Collapsed;
                if (mbWorkflow)
                {
                    foreach (WorkflowItem wfi in mWorkflowItems)
                    {
                        if (wfi.designerItem != null)
                        {
                            wfi.designerItem.Modifiable = true;
                        }
                    }
                    foreach (Connection cn in mAllWorkflowConnections.Values)
                    {
                        cn.Modifiable = true;
                    }
                }
            }
        }

        private void miRefreshUI_Click(object sender, RoutedEventArgs e)
        {
            doRefreshUI();
        }
        /// <summary>
        /// Starts a one-shot 500 ms timer that restores the saved dock position after a refresh. A
        /// pending timer is detached and disposed first, so at most one restore is waiting;
        /// AutoReset false makes it fire only once.
        /// </summary>
        private void SetTimer()
        {
            if (aTimer != null)
            {
                aTimer.Elapsed -= new ElapsedEventHandler(ATimer_Elapsed);
                aTimer.Dispose();
                aTimer = null;
            }
            // Create a timer with a half second interval.
            aTimer = new System.Timers.Timer(500);
            // Hook up the Elapsed event for the timer. 
            aTimer.Elapsed += new ElapsedEventHandler(ATimer_Elapsed);
            aTimer.AutoReset = false;
            aTimer.Enabled = true;
        }

        /// <summary>
        /// Only the latest timer is kept, so SetTimer can dispose it before making a new one.
        /// </summary>
        private System.Timers.Timer aTimer = null;

        // Specify what you want to happen when the Elapsed event is 
        // raised.
        private void ATimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Elapsed fires on a thread-pool thread, and window properties may only be changed on
            // the UI thread, so the restore is queued on the window's dispatcher.
            this.Dispatcher.BeginInvoke(new Action(() => {
                RestoreBotDockState();
            }), System.Windows.Threading.DispatcherPriority.Render);
        }

        /// <summary>
        /// Position chosen last through the dock menu; SaveBotDockState writes it.
        /// </summary>
        BotDockState mBotDockState = BotDockState.None;
        BotDockState m_defaultDockState = BotDockState.None;
        bool m_WindowDockStateRestored = false;

        /// <summary>
        /// Re-reads the main script and rebuilds the UI, queued on the dispatcher. It resets header
        /// fields and edit mode, in workflow mode detaches the start and end handlers and drops all
        /// items and connections, then runs doCheckMeta and doSetupUI as at startup, asks WPF to
        /// requery command states and schedules the dock restore. msIcon and mbUIFlow are not
        /// reset, so the icon and UIFlow mode keep the values they had.
        /// </summary>
        private void doRefreshUI()
        {
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                mbAutoRun = false;
                mbDashboard = false;
                mbNotifyIcon = false;
                msTitle = string.Empty;
                msHelp = string.Empty;
                DashboardModifiable = false;
                // Workflow state is only cleared when the previous build was a workflow; otherwise
                // mWorkflowItems is already empty.
                if (mbWorkflow)
                {
                    foreach (WorkflowItem wfi in mWorkflowItems)
                    {
                        if (wfi.designerItem != null)
                        {
                            wfi.designerItem.Modifiable = false;
                        }
                    }
                    if (mWorkflowItemStart != null) 
                    {
                        mWorkflowItemStart.designerItem.MouseLeftButtonDown -= new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
                        mWorkflowItemStart.designerItem.MouseEnter -= new MouseEventHandler(FlowItem_MouseEnter);
                        mWorkflowItemStart.designerItem.MouseLeave -= new MouseEventHandler(FlowItem_MouseLeave);
                    }
                    if (mWorkflowItemEnd != null)
                    {
                        mWorkflowItemEnd.designerItem.MouseDoubleClick -= new MouseButtonEventHandler(FlowItem_MouseDoubleClick);
                        mWorkflowItemEnd.designerItem.MouseLeftButtonDown -= new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
                    }

                    foreach (Connection cn in mAllWorkflowConnections.Values)
                    {
                        cn.Modifiable = false;
                    }

                    // New collections rather than Clear, so the previous diagram's items and
                    // connections are no longer referenced by the new build.
                    mWorkflowItems = new List<WorkflowItem>();
                    mAllWorkflowConnections = new Dictionary<string, Connection>();
                    mAllWorkflowItems = new Dictionary<string, WorkflowItem>();
                    mWorkflowItemStart = null;
                    mWorkflowItemEnd = null;
                    mbWorkflow = false;
                }
                miAllowModifyUI.Visibility = System.Windows.Visibility.Visible;

                // Order matters: doCheckMeta fills the fields that doSetupUI reads.
                doCheckMeta();
                doSetupUI();
                System.Windows.Input.CommandManager.InvalidateRequerySuggested();

                // The timer re-docks the window after the rebuild has changed its size.
                SetTimer();
            }), System.Windows.Threading.DispatcherPriority.Normal);
        }

        /// <summary>
        /// Sets the abort flag on LogManager and also sends Ctrl+Alt+Q; this window never registers
        /// Q, so it does not catch that keystroke itself.
        /// </summary>
        private void doAbortScript(object sender, RoutedEventArgs e)
        {
            LogManager.Instance.Aborted = true;
            InputUtils.SendKeysCtrlAltQ();
        }
        private void miAbout_Click(object sender, RoutedEventArgs e)
        {
            // Shows the window title with the full version, using the about description as the
            // caption.
            MessageBox.Show(this, this.Title + " " + RevisionClass.FullVersion, WPFResourceService.GetUIString("directive.about.description"));
        }
        /// <summary>
        /// Help from a menu item has a sender that is not a Button, so the parameter stays empty
        /// and doRunUIAHelp falls back to 'help.txt'. A dashboard button with '#HELP guide.chm'
        /// opens 'guide.chm'; one without a file uses the help directive value, which may also be
        /// empty.
        /// </summary>
        private void miHelp_Click(object sender, RoutedEventArgs e)
        {
            string sHelpParam = string.Empty;
            if (sender is Button)
            {
                Button btn = (Button)sender;
                if (btn.Tag is DashboardItem)
                {
                    // A help button opens its own help file ("#HELP file"), else the help file
                    // from the header.
                    sHelpParam = ((DashboardItem)btn.Tag).actionCommand;
                    if (!sHelpParam.StartsWith("#HELP ")) sHelpParam = msHelp;
                    if (sHelpParam.StartsWith("#HELP "))
                    {
                        sHelpParam = sHelpParam.Substring("#HELP".Length).Trim();
                    }
                }
            }
            doRunUIAHelp(sHelpParam);
        }

        /// <summary>
        /// Finds and opens a help file. An empty name means 'help.txt'. A relative name is tried in
        /// ..\doc\&lt;UI locale&gt;, or ..\doc, when running from bin, then in the executable
        /// folder, then in ..\Scripts from bin; an absolute name is used as given. If none exists,
        /// the first .chm next to the executable, then in ..\Scripts, is used. Example: 'guide.pdf'
        /// from bin with ..\doc\&lt;locale&gt; present opens that folder's guide.pdf.
        /// </summary>
        private void doRunUIAHelp(string sParams)
        {
            if (string.IsNullOrWhiteSpace(sParams))
            {
                sParams = "help.txt";
            }


            string sLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string sDirectory = System.IO.Path.GetDirectoryName(sLocation);
            System.IO.DirectoryInfo dirInfo = new System.IO.DirectoryInfo(sDirectory);

            string sSearchInFolder = string.Empty;
            if (!System.IO.Path.IsPathRooted(sParams))
            {
                string sDir = sDirectory;
                if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                {
                    // The locale-specific doc folder is preferred over the plain doc folder;
                    // outside bin, sDir stays the executable folder.
                    string sTry2SpecialLocFatherDocReferenceDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "doc", cyrevan.script.common.ResolverFactory.UIInstance.LocaleId);
                    if (System.IO.Directory.Exists(sTry2SpecialLocFatherDocReferenceDirectory))
                    {
                        sDir = sTry2SpecialLocFatherDocReferenceDirectory;
                    }
                    else
                    {
                        sTry2SpecialLocFatherDocReferenceDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "doc");
                        if (System.IO.Directory.Exists(sTry2SpecialLocFatherDocReferenceDirectory))
                        {
                            sDir = sTry2SpecialLocFatherDocReferenceDirectory;
                        }
                    }
                }
                sSearchInFolder = System.IO.Path.Combine(sDir, sParams);
                if (!System.IO.File.Exists(sSearchInFolder))
                {
                    // Second try in the executable folder; outside bin this repeats the first try.
                    sSearchInFolder = System.IO.Path.Combine(sDirectory, sParams);
                }
                if (!System.IO.File.Exists(sSearchInFolder))
                {
                    if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                    {
                        string sTry1FocusSpecialLocScriptDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                        if (System.IO.Directory.Exists(sTry1FocusSpecialLocScriptDirectory))
                        {
                            sDir = sTry1FocusSpecialLocScriptDirectory;
                            sSearchInFolder = System.IO.Path.Combine(sDir, sParams);
                        }
                    }
                }
                if (!System.IO.File.Exists(sSearchInFolder))
                {
                    sSearchInFolder = string.Empty;
                }
            }
            else
            {
                sSearchInFolder = sParams;
            }

            // Nothing matched by name, so any compiled help file is taken instead.
            if(string.IsNullOrEmpty(sSearchInFolder))
            {
                System.IO.FileInfo[] fileInfoArr = dirInfo.GetFiles("*.chm");
                if (fileInfoArr.Length > 0)
                {
                    sSearchInFolder = fileInfoArr[0].FullName;
                }              

                if (string.IsNullOrEmpty(sSearchInFolder))
                {
                    string sDir = sDirectory;
                    if (dirInfo.Name.ToLowerInvariant().Equals("bin"))
                    {
                        string sTry1FocusSpecialLocScriptDirectory = System.IO.Path.Combine(dirInfo.Parent.FullName, "Scripts");
                        if (System.IO.Directory.Exists(sTry1FocusSpecialLocScriptDirectory))
                        {
                            sDir = sTry1FocusSpecialLocScriptDirectory;
                            System.IO.DirectoryInfo dirInfo2 = new System.IO.DirectoryInfo(sDir);
                            fileInfoArr = dirInfo2.GetFiles("*.chm");
                            if (fileInfoArr.Length > 0)
                            {
                                sSearchInFolder = fileInfoArr[0].FullName;
                            }
                        }
                    }
                }
            }
            // Nothing opens when no candidate exists, including an absolute path to a missing
            // file.
            if (System.IO.File.Exists(sSearchInFolder))
            {
                // .chm files go to the help viewer; any other file is handed to Process.Start.
                if (sSearchInFolder.ToLowerInvariant().EndsWith(".chm"))
                {
                    cyrevan.utils.HelpUtils.ShowThisHelpFile(sSearchInFolder, null, null);
                }
                else
                {
                    System.Diagnostics.Process.Start(sSearchInFolder);
                }
            }
        }
        private void miClose_Click(object sender, RoutedEventArgs e)
        {
            doClose();
        }

        /// <summary>
        /// Plain minimize; Window_StateChanged then decides whether the window goes to the tray.
        /// </summary>
        private void btnMinimize_Click(object sender, RoutedEventArgs e)
        {
            this.WindowState = System.Windows.WindowState.Minimized;
        }
        /// <summary>
        /// Closing raises Window_Closed, which removes the tray icon; Environment.Exit(0) then ends
        /// the whole process, not just this window.
        /// </summary>
        private void doClose()
        {
            Window.GetWindow(this).Close();
            System.Environment.Exit(0);
        }
        /// <summary>
        /// Removes the tray icon when the window closes and clears the field, so no later code
        /// touches a disposed icon.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            if (notifyIcon != null)
            {
                notifyIcon.Visible = false;
                notifyIcon.Dispose();
                notifyIcon = null;
            }
        }
        /// <summary>
        /// Minimize to tray: only when the script asked for a tray icon and one was built, the
        /// minimized window is hidden and the icon shown with a balloon tip, timeout 1000 ms. The
        /// balloon and hover texts start with the script title when there is one, else default UI
        /// strings are used. NotifyIcon_DoubleClick brings the window back.
        /// </summary>
        private void HandleWindowStateChanged()
        {
            if (this.WindowState == WindowState.Minimized)
            {
                if (mbNotifyIcon)
                {
                    if (notifyIcon != null)
                    {
                        this.Hide();
                        if (string.IsNullOrEmpty(msTitle))
                        {
                            notifyIcon.BalloonTipTitle = WPFResourceService.GetUIString("bot.tip.title");
                            notifyIcon.BalloonTipText = WPFResourceService.GetUIString("bot.tip.text");
                            notifyIcon.Text = WPFResourceService.GetUIString("bot.title");
                        }
                        else
                        {
                            notifyIcon.BalloonTipTitle = msTitle + " " + WPFResourceService.GetUIString("bot.tip.title");
                            notifyIcon.BalloonTipText = msTitle + " " + WPFResourceService.GetUIString("bot.tip.text");
                            notifyIcon.Text = msTitle + " " + WPFResourceService.GetUIString("bot.title");
                        }
                        notifyIcon.Visible = true;
                        notifyIcon.ShowBalloonTip(1000);
                    }
                }
            }
        }

        private void Window_StateChanged(object sender, EventArgs e)
        {
            HandleWindowStateChanged();
        }
        /// <summary>
        /// Reads the saved position from disk and applies it; used by the post-refresh timer and by
        /// the first ContentRendered.
        /// </summary>
        private void RestoreBotDockState()
        {
            _doDock(RetrieveBotDockState());
        }
        /// <summary>
        /// None and values outside the enum leave the window where it is; every other value calls
        /// its docking method.
        /// </summary>
        private void _doDock(BotDockState bds)
        {
            switch (bds)
            {
                case BotDockState.None:
                    break;
                case BotDockState.Left:
                    doDockToLeft();
                    break;
                case BotDockState.TopLeft:
                    doDockToTopLeft();
                    break;
                case BotDockState.Top:
                    doDockToTop();
                    break;
                case BotDockState.TopRight:
                    doDockToTopRight();
                    break;
                case BotDockState.Right:
                    doDockToRight();
                    break;
                case BotDockState.BottomRight:
                    doDockToBottomRight();
                    break;
                case BotDockState.Bottom:
                    doDockToBottom();
                    break;
                case BotDockState.BottomLeft:
                    doDockToBottomLeft();
                    break;
                case BotDockState.Center:
                    doDockToCenter();
                    break;
            }
        }
        private void Window_ContentRendered(object sender, EventArgs e)
        {
            //This Event is raised after the Window (self) is rendered.
            if (!m_WindowDockStateRestored) RestoreBotDockState();
        }

        /// <summary>
        /// Returns the value of a header directive given by its resource id, searching all lines,
        /// not only the first ones. A line must start with '#', begin with the localized directive
        /// text in any case, and have '=' or whitespace right after it. If the directive text is
        /// '#NAME', the line '#NAME = Robot' gives 'Robot'. The first matching line decides, even
        /// when its value is empty; no match gives an empty string.
        /// </summary>
        private string parseDirectiveValue(string[] sLines, string sId)
        {
            string[] locales = cyrevan.script.common.ResolverFactory.AvailableLocales();//必须大小写不敏感:语言环境变量应该用小写但是用户可能用大写！
            string sValue = string.Empty;
            for (int iLine = 0; iLine < sLines.Length; iLine++)
            {
                if (sLines[iLine].StartsWith("#"))
                {
                    foreach (string sLocaleId in locales)
                    {
                        string sDirectiveId = WPFResourceService.GetLocaleString(sLocaleId, sId);
                        // The line must be longer than the directive plus one character, so a line
                        // made only of the directive and a single '=' is never taken.
                        if (sLines[iLine].Length > sDirectiveId.Length + 1)
                        {
                            if (sLines[iLine].ToUpperInvariant().StartsWith(sDirectiveId.ToUpperInvariant()))
                            {
                                // The character right after the directive must be '=' or
                                // whitespace, so '#NAMES' does not match the directive '#NAME'.
                                char cAt = sLines[iLine].ElementAt(sDirectiveId.Length);
                                if (cAt.Equals('=') || char.IsWhiteSpace(cAt))
                                {
                                    sValue = sLines[iLine].Substring(sDirectiveId.Length).Trim();
                                    sValue = sValue.TrimStart(new char[] { '=' }).Trim();
                                    if (!string.IsNullOrEmpty(sValue))
                                    {
                                        return sValue;
                                    }
                                    else
                                    {
                                        return string.Empty;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Closes the startup splash screen through its own dispatcher, since it may belong to
        /// another thread, and clears the static reference so the close is requested once.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (cyrevan.UIAStudio.Startup.SplashScreenWindow.SplashScreen != null)
            {
                cyrevan.UIAStudio.Startup.SplashScreenWindow.SplashScreen.Dispatcher.BeginInvoke(new System.Windows.Forms.MethodInvoker(cyrevan.UIAStudio.Startup.SplashScreenWindow.SplashScreen.Close));
                cyrevan.UIAStudio.Startup.SplashScreenWindow.SplashScreen = null;
            }
        }

        /// <summary>
        /// One parsed workflow step: type and name come from doCheckMeta, size and storyboard names
        /// are set per type, and designerItem is set once doSetupUI draws the shape. Outcome
        /// markers keep designerItem null.
        /// </summary>
        private class WorkflowItem
        {
            public double left;
            public double top;
            public double width;
            public double height;
            /// <summary>
            /// Names of storyboard resources looked up with FindResource on the shape;
            /// 'enterStart', 'enterProcess' and 'enterEnd' are the values doCheckMeta assigns.
            /// </summary>
            public string enterAnimation;
            public string exitAnimation;
            public string type = string.Empty;
            public string name = string.Empty;
            public string actionCommand = string.Empty;
            public string actionParameter = string.Empty;
            public string hotkey = string.Empty;
            public string tooltip = string.Empty;
            public FlowItem designerItem = null;

            public WorkflowItem(string type)
            {
                this.type = type;
            }
        }

        /// <summary>
        /// Node of the dashboard tree: type is 'button', 'separator', 'tab' or 'tabitem'. Tabs hold
        /// tab items in children and tab items hold buttons and separators. actionCommand holds a
        /// script name or a '#' token, actionParameter a '{...}' block, and hotkey a single
        /// character.
        /// </summary>
        private class DashboardItem
        {
            public string type = string.Empty;
            public string name = string.Empty;
            public string actionCommand = string.Empty;
            public string actionParameter = string.Empty;
            public string hotkey = string.Empty;
            public string tooltip = string.Empty;
            public List<DashboardItem> children = new List<DashboardItem>();

            public DashboardItem()
            {
            }

            /// <summary>
            /// Joins the non-empty type, name and command with commas, e.g.
            /// 'button,Build,build.uia'; when only the name is set the result starts with a comma,
            /// and when all three are empty the type's full name is returned.
            /// </summary>
            public override string ToString()
            {
                StringBuilder sbItem = new StringBuilder();
                if (!string.IsNullOrEmpty(type)) sbItem.Append(type);
                if (!string.IsNullOrEmpty(name)) sbItem.Append("," + name);
                if (!string.IsNullOrEmpty(actionCommand)) sbItem.Append("," + actionCommand);
                if (sbItem.Length > 0) return sbItem.ToString();
                return base.ToString();
            }
        }
    }
}
