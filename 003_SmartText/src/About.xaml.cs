/*
 * Shows the program name with the major and minor parts of the executing assembly's version, e.g.
 * SmartText v1.2 for assembly version 1.2.3.4.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;

namespace SmartText
{
    /// <summary>
    /// About.xaml の相互作用ロジック
    /// </summary>
    public partial class About
    {
        public About()
        {
            InitializeComponent();
            var v = Assembly.GetExecutingAssembly().GetName().Version;
            lblInfo.Text = string.Format("SmartText v{0}.{1}", v.Major, v.Minor);
        }
    }
}
