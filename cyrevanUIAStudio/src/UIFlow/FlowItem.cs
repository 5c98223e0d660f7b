/*
 * A WPF content control that draws one node on a flow canvas and holds its data in dependency
 * properties: title, type tag, file reference and reference lines, animation names, selection and
 * hover state. Mouse enter and leave copy the Modifiable and RunOnClick flags into hover-only
 * flags, and a preview mouse-down changes the selection through the SelectionService of a
 * UIFlowCanvas that is the item's direct visual parent. When the item loads, it wires up its
 * template: it may swap the drag thumb's template, registers the AlertBox and Flier elements under
 * this item's name scope, and subscribes to left clicks. If RunOnClick is set, a left click runs
 * the script at _absoluteFilePath once, then clears RunOnClick.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.ComponentModel;
using System.IO;
using System.Windows.Markup;
using System.Windows.Shapes;
using cyrevan.UIAStudio.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using cyrevan.UIAStudio.Recorder.Support;
using cyrevan.script;
using System.Windows.Media.Animation;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// These attributes declare the named template parts. Of these, FlowItem_Loaded looks up only
    /// PART_ContentPresenter and PART_DragThumb, and it carries on quietly when either one is
    /// absent.
    /// </summary>
    [TemplatePart(Name = "PART_DragThumb", Type = typeof(DragThumb))]
    [TemplatePart(Name = "PART_ResizeDecorator", Type = typeof(Control))]
    [TemplatePart(Name = "PART_ConnectorDecorator", Type = typeof(Control))]
    [TemplatePart(Name = "PART_ContentPresenter", Type = typeof(ContentPresenter))]
    [TemplatePart(Name = "PART_Title", Type = typeof(TextBlock))]
    public class FlowItem : ContentControl, ISelectable, IGroupable, INotifyPropertyChanged
    {
        /// <summary>
        /// DependencyProperty for RunOnClick property.
        /// </summary>
        public static readonly DependencyProperty RunOnClickProperty =
            DependencyProperty.Register("RunOnClick", typeof(bool), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for Modifiable property.
        /// </summary>
        public static readonly DependencyProperty ModifiableProperty =
            DependencyProperty.Register("Modifiable", typeof(bool), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for IsMouseOverAndModifiable property.
        /// </summary>
        public static readonly DependencyProperty IsMouseOverAndModifiableProperty =
            DependencyProperty.Register("IsMouseOverAndModifiable", typeof(bool), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for IsMouseOverAndRunOnClick property.
        /// </summary>
        public static readonly DependencyProperty IsMouseOverAndRunOnClickProperty =
            DependencyProperty.Register("IsMouseOverAndRunOnClick", typeof(bool), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for ParentID property.
        /// </summary>
        public static readonly DependencyProperty ParentIDProperty =
            DependencyProperty.Register("ParentID", typeof(Guid), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for IsGroup property.
        /// </summary>
        public static readonly DependencyProperty IsGroupProperty =
            DependencyProperty.Register("IsGroup", typeof(bool), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for Title property.
        /// </summary>
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// DependencyProperty for Step Type property.
        /// </summary>
        public static readonly DependencyProperty TypeTagProperty =
            DependencyProperty.Register("TypeTag", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// DependencyProperty for File Reference.
        /// </summary>
        public static readonly DependencyProperty FileReferenceProperty =
            DependencyProperty.Register("FileReference", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// Backing list for FileReferences. It stays null until the getter first reads it, so items
        /// that never use references do not allocate a list.
        /// </summary>
        private List<FileReferenceData> FileReferenceList = null;

        /// <summary>
        /// Integer with a default of 0. Like the other reference properties, its CLR setter also
        /// raises PropertyChanged.
        /// </summary>
        public static readonly DependencyProperty RefMatchMethodProperty =
            DependencyProperty.Register("RefMatchMethod", typeof(int), typeof(FlowItem), new FrameworkPropertyMetadata(0));

        /// <summary>
        /// Start and end markers for a reference are stored as strings, not numbers, and both
        /// default to an empty string.
        /// </summary>
        public static readonly DependencyProperty RefStartLineProperty =
            DependencyProperty.Register("RefStartLine", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        public static readonly DependencyProperty RefEndLineProperty =
            DependencyProperty.Register("RefEndLine", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));           

        /// <summary>
        /// DependencyProperty for Normal Animation property.
        /// </summary>
        public static readonly DependencyProperty NormalAnimationProperty =
            DependencyProperty.Register("NormalAnimation", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// DependencyProperty for Running Animation property.
        /// </summary>
        public static readonly DependencyProperty RunningAnimationProperty =
            DependencyProperty.Register("RunningAnimation", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// DependencyProperty for Done Animation property.
        /// </summary>
        public static readonly DependencyProperty DoneAnimationProperty =
            DependencyProperty.Register("DoneAnimation", typeof(string), typeof(FlowItem), new FrameworkPropertyMetadata(String.Empty));

        /// <summary>
        /// DependencyProperty for IsSelected property.
        /// </summary>
        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(FlowItem), new FrameworkPropertyMetadata(false));

        /// <summary>
        /// DependencyProperty for DragThumbTemplate property.
        /// </summary>
        public static readonly DependencyProperty DragThumbTemplateProperty =
            DependencyProperty.RegisterAttached("DragThumbTemplate", typeof(ControlTemplate), typeof(FlowItem));

        /// <summary>
        /// DependencyProperty for ConnectorDecoratorTemplate property.
        /// </summary>
        public static readonly DependencyProperty ConnectorDecoratorTemplateProperty =
            DependencyProperty.RegisterAttached("ConnectorDecoratorTemplate", typeof(ControlTemplate), typeof(FlowItem));

        /// <summary>
        /// Script path used by the left-click handler. A click runs nothing while it is empty or
        /// while no file exists at that path.
        /// </summary>
        internal string _absoluteFilePath = String.Empty;

        /// <summary>
        /// The title defaults to the Guid's text, so every new item has a unique, non-empty title
        /// until one is set. Template parts exist only after the template is applied, so their
        /// wiring waits for Loaded.
        /// </summary>
        public FlowItem(Guid id)
        {
            this.id = id;

            this.Loaded += new RoutedEventHandler(FlowItem_Loaded);

            this.Title = id.ToString();
       
        }

        /// <summary>
        /// Same as the Guid-only constructor, except that the caller supplies the title instead of
        /// using the Guid text.
        /// </summary>
        public FlowItem(Guid id, string title)
        {
            this.id = id;
            this.Title = title;

            this.Loaded += new RoutedEventHandler(FlowItem_Loaded);
        }

        /// <summary>
        /// Gives each item made without arguments a fresh random ID.
        /// </summary>
        public FlowItem()
            : this(Guid.NewGuid())
        {
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Notifies subscribers, and does nothing when there are none. Only the CLR setters that
        /// call this method raise the event. Values set straight through SetValue, by bindings, or
        /// by XAML styles do not raise it.
        /// </summary>
        public void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (this.PropertyChanged != null)
            {
                PropertyChanged(this, e);
            }
        }

        /// <summary>
        /// Assigned only in the constructors and exposed read-only through ID, so an item keeps the
        /// same identity for its whole life.
        /// </summary>
        private Guid id;

        public Guid ID
        {
            get 
            { 
                return id; 
            }
        }

        /// <summary>
        /// When true, a left click runs the referenced script. The click handler sets it back to
        /// false before running, so each true value allows one run.
        /// </summary>
        public bool RunOnClick
        {
            get
            {
                return (bool)GetValue(RunOnClickProperty);
            }
            set
            {
                SetValue(RunOnClickProperty, value);
            }
        }

        public bool Modifiable
        {
            get
            {
                return (bool)GetValue(ModifiableProperty);
            }
            set
            {
                SetValue(ModifiableProperty, value);
            }
        }

        /// <summary>
        /// Set only by OnMouseEnter and OnMouseLeave. It is true only while the pointer is over the
        /// item and Modifiable was true when the pointer entered.
        /// </summary>
        public bool IsMouseOverAndModifiable
        {
            get
            {
                return (bool)GetValue(IsMouseOverAndModifiableProperty);
            }
            set
            {
                SetValue(IsMouseOverAndModifiableProperty, value);
            }
        }

        public bool IsMouseOverAndRunOnClick
        {
            get
            {
                return (bool)GetValue(IsMouseOverAndRunOnClickProperty);
            }
            set
            {
                SetValue(IsMouseOverAndRunOnClickProperty, value);
            }
        }

        /// <summary>
        /// Takes a snapshot of both flags when the pointer enters. If Modifiable or RunOnClick
        /// changes while the pointer stays over the item, the hover flags keep the old values until
        /// the next enter.
        /// </summary>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            IsMouseOverAndModifiable = Modifiable;
            this.IsMouseOverAndRunOnClick = RunOnClick;
            base.OnMouseEnter(e);
        }

        /// <summary>
        /// Clears both hover flags whatever the source flags are, so the hover-only visuals turn
        /// off when the pointer leaves.
        /// </summary>
        protected override void OnMouseLeave(MouseEventArgs e)
        {
            IsMouseOverAndModifiable = false;
            this.IsMouseOverAndRunOnClick = false;
            base.OnMouseLeave(e);
        }

        /// <summary>
        /// Gets or sets the ParentID property. This dependency property 
        /// indicates the ID of the parent item.
        /// </summary>
        public Guid ParentID
        {
            // No default value is registered, so ParentID starts as Guid.Empty.
            get 
            {
                return (Guid)GetValue(ParentIDProperty); 
            }
            set
            {             
                SetValue(ParentIDProperty, value); 
            }
        }

        /// <summary>
        /// Gets or sets whether the item is a group.
        /// </summary>
        public bool IsGroup
        {
            get 
            { 
                return (bool)GetValue(IsGroupProperty);
            }
            set 
            { 
                SetValue(IsGroupProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Title property. This dependency property 
        /// indicates the title of the item.
        /// </summary>
        public string Title
        {
            get 
            {
                return (string)GetValue(TitleProperty);
            }
            set 
            {                
                SetValue(TitleProperty, value); 
            }
        }

        public string TypeTag
        {
            get
            {
                return (string)GetValue(TypeTagProperty);
            }
            set
            {
                SetValue(TypeTagProperty, value);
            }
        }

        /// <summary>
        /// The click handler checks that this string is non-empty, but the script it runs comes
        /// from _absoluteFilePath, not from this value.
        /// </summary>
        public string FileReference
        { 
            get
            {
                return (string)GetValue(FileReferenceProperty);
            }
            set
            {
                SetValue(FileReferenceProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("FileReference"));
            }
        }

        /// <summary>
        /// Read-only property that creates the list on first access and always returns that same
        /// instance. Callers change references by editing the returned list. The list is never
        /// replaced.
        /// </summary>
        public List<FileReferenceData> FileReferences
        {
            get
            {
                if (this.FileReferenceList == null)
                {
                    this.FileReferenceList = new List<FileReferenceData>();
                }

                return this.FileReferenceList;
            }            
        }

        /// <summary>
        /// Stored as an int, so any integer is accepted, with no range check here.
        /// </summary>
        public int RefMatchMethod
        {
            get
            {                
                return (int)GetValue(RefMatchMethodProperty);
            }
            set
            {
                SetValue(RefMatchMethodProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("RefMatchMethod"));
            }
        }

        public string RefStartLine
        {
            get
            {
                return (string)GetValue(RefStartLineProperty);
            }
            set
            {
                SetValue(RefStartLineProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("RefStartLine"));
            }
        }

        public string RefEndLine
        {
            get
            {
                return (string)GetValue(RefEndLineProperty);
            }
            set
            {
                SetValue(RefEndLineProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("RefEndLine"));
            }
        }

        public string NormalAnimation
        {
            get
            {
                return (string)GetValue(NormalAnimationProperty);
            }
            set
            {
                SetValue(NormalAnimationProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("NormalAnimation"));
            }
        }

        public string state_RunningAnimation = String.Empty;
        /// <summary>
        /// The three animation properties hold names as strings, default to empty, and raise
        /// PropertyChanged from their CLR setters.
        /// </summary>
        public string RunningAnimation
        {
            get
            {
                return (string)GetValue(RunningAnimationProperty);
            }
            set
            {
                SetValue(RunningAnimationProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("RunningAnimation"));
            }
        }

        public string DoneAnimation 
        {
            get
            {
                return (string)GetValue(DoneAnimationProperty);
            }
            set
            {
                SetValue(DoneAnimationProperty, value);
                this.OnPropertyChanged(new PropertyChangedEventArgs("DoneAnimation"));
            }
        }

        /// <summary>
        /// Gets or sets the IsSelected property. This dependency property 
        /// indicates whether the node is selected.
        /// </summary>
        public bool IsSelected
        {
            // OnPreviewMouseDown reads this flag to decide how to change the selection. The setter
            // does not raise PropertyChanged itself.
            get 
            {
                return (bool)GetValue(IsSelectedProperty);
            }
            set 
            {                
                SetValue(IsSelectedProperty, value);
            }
        }

        #region DragThumbTemplate

        /// <summary>
        /// Gets the DragThumbTemplate property.  This attached property 
        /// indicates the ControlTemplate for the Drag Thumb of the node.
        /// </summary>
        public static ControlTemplate GetDragThumbTemplate(UIElement element)
        {
            // Reads the attached value from whatever element is passed in. FlowItem_Loaded passes
            // the content element, not the FlowItem, so that content can choose its own drag
            // thumb.
            return (ControlTemplate)element.GetValue(DragThumbTemplateProperty);
        }

        /// <summary>
        /// Sets the DragThumbTemplate property.  This attached property 
        /// indicates the ControlTemplate for the Drag Thumb of the node.
        /// </summary>
        public static void SetDragThumbTemplate(UIElement element, ControlTemplate value)
        {
            element.SetValue(DragThumbTemplateProperty, value);
        }

        #endregion /* DragThumbTemplate */

        #region ConnectorDecoratorTemplate

        /// <summary>
        /// Gets the ConnectorDecoratorTemplate property.  This attached property 
        /// indicates the ControlTemplate for the Connector Decorator of the node.
        /// </summary>
        public static ControlTemplate GetConnectorDecoratorTemplate(UIElement element)
        {
            // Attached property getter. It works on any UIElement, like the drag thumb template
            // accessor above.
            return (ControlTemplate)element.GetValue(ConnectorDecoratorTemplateProperty);
        }

        /// <summary>
        /// Sets the ConnectorDecoratorTemplate property.  This attached property 
        /// indicates the ControlTemplate for the Connector Decorator of the node.
        /// </summary>
        public static void SetConnectorDecoratorTemplate(UIElement element, ControlTemplate value)
        {
            element.SetValue(ConnectorDecoratorTemplateProperty, value);
        }

        #endregion /* ConnectorDecoratorTemplate */

        #region IsDragConnectionOver

        /// <summary>
        /// IsDragConnectionOver Dependency Property
        /// </summary>
        public static readonly DependencyProperty IsDragConnectionOverProperty =
            DependencyProperty.Register("IsDragConnectionOver", typeof(bool), typeof(FlowItem),
                new FrameworkPropertyMetadata(false));

        /// <summary>
        /// Gets or sets the IsDragConnectionOver property.  This dependency property 
        /// indicates whether a drag is over the node.
        /// </summary>
        public bool IsDragConnectionOver
        {
            // Defaults to false. It only stores the value and adds no logic of its own.
            get { return (bool)GetValue(IsDragConnectionOverProperty); }
            set { SetValue(IsDragConnectionOverProperty, value); }
        }

        #endregion /* IsDragConnectionOver */

        /// <summary>
        /// Points the default style key at FlowItem so that a theme style keyed to FlowItem
        /// applies. Without this, the item would use the ContentControl style, and the template
        /// parts looked up in FlowItem_Loaded would not be found.
        /// </summary>
        static FlowItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(FlowItem),
                new FrameworkPropertyMetadata(typeof(FlowItem)));
        }

        /// <summary>
        /// Runs in the preview (tunneling) phase, so the selection is already updated when the drag
        /// thumb and click handlers see the bubbling event. With Ctrl or Shift held, the click
        /// toggles only this item. Without them, a click on an unselected item goes to SelectItem,
        /// and a click on an already selected item leaves the current selection as it is.
        /// </summary>
        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);

            // Only a UIFlowCanvas that is the direct visual parent counts. If the item sits
            // anywhere else, the click changes no selection and the item does not take focus.
            UIFlowCanvas owner = VisualTreeHelper.GetParent(this) as UIFlowCanvas;
            if (owner != null)
            {
                // If Control or Shift are not pressed and the item is not currently selected,
                // unselect everything else.
                if ((Keyboard.Modifiers & (ModifierKeys.Control | ModifierKeys.Shift)) != ModifierKeys.None)
                {
                    if (IsSelected == false)
                    {
                        owner.SelectionService.AddToSelection(this);
                    }
                    else
                    {
                        owner.SelectionService.RemoveFromSelection(this);
                    }
                }
                else if (IsSelected == false)
                {
                    owner.SelectionService.SelectItem(this);
                }

                // Gives the item keyboard focus after every selection change made on the canvas,
                // including a click on an item that was already selected.
                this.Focus();
            }

            // Leaves the event unhandled so that it keeps routing to the drag thumb and to the
            // MouseLeftButtonDown handler added in FlowItem_Loaded.
            e.Handled = false;
        }

        /// <summary>
        /// The template is null until one is applied. In that case the method returns at once and,
        /// among other things, never subscribes the left-click handler.
        /// </summary>
        private void FlowItem_Loaded(object sender, RoutedEventArgs e)
        {
            if (this.Template != null)
            {
                //Retrieve the prefdefined DragThumb
                ContentPresenter cp = this.Template.FindName("PART_ContentPresenter", this) as ContentPresenter;
                if (cp != null)
                {
                    // The ContentPresenter's first visual child is taken to be the content
                    // element. If the presenter has no children yet, element is null and the drag
                    // thumb keeps its default template.
                    UIElement element = VisualTreeHelper.GetChildrenCount(cp) > 0 ? VisualTreeHelper.GetChild(cp, 0) as UIElement : null;
                    if (element != null)
                    {
                        DragThumb dragThumb = this.Template.FindName("PART_DragThumb", this) as DragThumb;
                        if (dragThumb != null)
                        {
                            ControlTemplate template = FlowItem.GetDragThumbTemplate(element);
                            if (template != null)
                            {
                                // The override is applied only when the content set a
                                // DragThumbTemplate. A null value leaves the thumb's own template
                                // in place.
                                dragThumb.Template = template;
                            }
                        }
                    }
                }

                // Named template elements live in the template's own name scope, so this.FindName
                // does not see them. Registering the element in the item's scope lets later name
                // lookups on the item resolve to the rectangle inside the template.
                Rectangle alertBox = this.Template.FindName("AlertBox", this) as Rectangle;

                if (null != alertBox)
                {
                    object name = this.FindName("AlertBox");
                    // The FindName check prevents a second registration, which would throw for a
                    // duplicate name if Loaded fires again.
                    if (null == name)
                    {
                        INameScope scope = NameScope.GetNameScope(this as DependencyObject);
                        // Reuses the item's existing name scope when there is one and creates one
                        // otherwise. Calling SetNameScope again with the same scope changes
                        // nothing.
                        if (null == scope) scope = new NameScope();

                        NameScope.SetNameScope(this as DependencyObject, scope);
                        this.RegisterName("AlertBox", alertBox);
                    }
                }

                // Same registration pattern as AlertBox, applied to the image named Flier so it
                // can be found by name on the item.
                Image btnFileReference = this.Template.FindName("Flier", this) as Image;
                if (null != btnFileReference)
                {
                    object name = this.FindName("Flier");
                    if (null == name)
                    {
                        INameScope scope = NameScope.GetNameScope(this as DependencyObject);
                        if (null == scope) scope = new NameScope();

                        NameScope.SetNameScope(this as DependencyObject, scope);
                        this.RegisterName("Flier", btnFileReference);
                    }
                }
                // The click handler is subscribed here rather than in the constructor, so it
                // exists only once the item has loaded with a template.
                this.MouseLeftButtonDown += new MouseButtonEventHandler(FlowItem_MouseLeftButtonDown);
            }
        }

        /// <summary>
        /// All four conditions must hold: RunOnClick is true, FileReference is non-empty,
        /// _absoluteFilePath is non-empty, and the file exists. For example, with RunOnClick true
        /// and FileReference set but _absoluteFilePath empty, nothing happens and RunOnClick stays
        /// true.
        /// </summary>
        void FlowItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (true == RunOnClick)
            {
                if (!String.IsNullOrEmpty(this.FileReference))
                {
                    if (!string.IsNullOrEmpty(_absoluteFilePath))
                    {
                        if (System.IO.File.Exists(_absoluteFilePath))
                        {
                            // Both flags are cleared before the run is queued, so a second click
                            // before the script starts finds RunOnClick false and queues nothing.
                            RunOnClick = false;
                            IsMouseOverAndRunOnClick = false;
                            InputUtils.ProcessWait();
                            // BeginInvoke queues the run at Normal priority on this item's
                            // dispatcher, so the click handler returns first and the script runs
                            // later on the UI thread.
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                ScriptExecutor.ExecuteScriptFile(_absoluteFilePath, false);
                            }), DispatcherPriority.Normal);
                        }
                    }
                }
            }            
        }
    }
}
