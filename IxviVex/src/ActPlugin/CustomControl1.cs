using System.Windows;
using System.Windows.Controls;
using System.Net.Http;
using System.Security.Cryptography;
using Newtonsoft.Json;
using MessageMedia.Messages.Models;
using System.Linq;
using Act.Framework;
using Act.Framework.Contacts;
using Act.Framework.FilteredView;
using Act.Framework.Emails;
using Act.Framework.Data;


namespace ActPlugin
{
    /// <summary>
    /// Follow steps 1a or 1b and 2 to use this custom control in a XAML file.
    ///
    /// Step 1a) Using this custom control in a XAML file that exists in the current project.
    /// Add this XmlNamespace attribute to the root element of the markup file where it is 
    /// to be used:
    ///
    ///     xmlns:MyNamespace="clr-namespace:ActPlugin"
    ///
    ///
    /// Step 1b) Using this custom control in a XAML file that exists in a different project.
    /// Add this XmlNamespace attribute to the root element of the markup file where it is 
    /// to be used:
    ///
    ///     xmlns:MyNamespace="clr-namespace:ActPlugin;assembly=PrinoLio"
    ///
    /// You will also need to add a project reference from the project where the XAML file lives
    /// to this project and Rebuild to avoid compilation errors:
    ///
    ///     Right click on the target project in the Solution Explorer and
    ///     "Add Reference"->"Projects"->[Browse to and select this project]
    ///
    ///
    /// Step 2)
    /// Go ahead and use your control in the XAML file.
    ///
    ///     <MyNamespace:CustomControl1/>
    ///
    /// </summary>
    public class CustomControl1 : Control
    {
        /// <summary>
        /// Registers CustomControl1 as its own default style key, so WPF looks up the control's
        /// template under this type and not under Control's. Without it the control renders with no
        /// template.
        /// </summary>
        static CustomControl1()
        {
            // The metadata override must run once per type, before any instance is created. The
            // static constructor guarantees both.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CustomControl1),
                new FrameworkPropertyMetadata(typeof(CustomControl1)));
        }        
    }
}
