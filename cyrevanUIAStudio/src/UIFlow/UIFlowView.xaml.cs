/*
 * Code-behind for a view that hosts the MyDesigner UIFlowCanvas. It exposes the canvas through
 * Designer and answers GetService requests for IScriptProvider with itself.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using cyrevan.script.common;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// Interaction logic for UIFlowView.xaml
    /// </summary>
    public partial class UIFlowView : UserControl, IServiceProvider, IScriptProvider
    {
        public UIFlowView()
        {
            // InitializeComponent must run first so that named elements such as MyDesigner exist.
            InitializeComponent();
            BuildNewDesigner();
        }

        public void BuildNewDesigner()
        {
            try
            {

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        #region IServiceProvider Members

        public object GetService(Type serviceType)
        {
            // Any other service type gives null, so callers must check the result.
            if (serviceType == typeof(IScriptProvider)) return this;
            else return null;
        }

        #endregion

        #region IScriptProvider Members

        public string ScriptFilePath()
        {
            IEnumerable<FlowItem> itms = from item in MyDesigner.Children.OfType<FlowItem>()
                                select item;
            // Returns an empty string whatever items are on the canvas.
            return string.Empty;
        }

        #endregion

        public UIFlowCanvas Designer
        {
            get
            {
                // MyDesigner is the canvas declared in the XAML and created by
                // InitializeComponent, so it is available once construction finishes.
                return MyDesigner;
            }
        }




    }
}
