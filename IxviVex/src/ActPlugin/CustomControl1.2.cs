/*
 * A WPF control whose static constructor makes it take its default look from a theme style keyed
 * to its own type.
 */
using System.Windows;
using System.Windows.Controls;

namespace ActPlugin
{
    public class CustomControl1 : Control
    {
        static CustomControl1()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CustomControl1), new FrameworkPropertyMetadata(typeof(CustomControl1)));
        }
    }
}
