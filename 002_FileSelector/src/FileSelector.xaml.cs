/*
 * Lets the user pick a file path through a Windows Forms open or save dialog and exposes the
 * settings and the result as WPF dependency properties. The CLR properties only read and write
 * those dependency properties. The browse click handler builds the dialog chosen by
 * FileDialogType, seeds it with the current FileName and FileFilter, and copies the picked path
 * back into FileName.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace FileSelector
{
    /// <summary>
    /// Interaction logic for FileSelector.xaml
    /// </summary>
    public partial class FileSelector : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Selects which dialog class btnBrowse_Click creates.
        /// </summary>
        public enum enFileDialogType
        {
            OpenFileDialog,
            SaveFileDialog
        }

        public static readonly DependencyProperty LabelTextProperty =
            DependencyProperty.Register("LabelText", typeof(String), typeof(FileSelector), new PropertyMetadata("File:"));

        public static readonly DependencyProperty ButtonTextProperty =
            DependencyProperty.Register("ButtonText", typeof(String), typeof(FileSelector), new PropertyMetadata("Browse..."));

        /// <summary>
        /// Defaults to an empty string rather than null, so the getter does not throw before any
        /// file is chosen. Binds two-way by default, so a browsed or typed file reaches the bound
        /// source.
        /// </summary>
        public static readonly DependencyProperty FileNameProperty =
            DependencyProperty.Register("FileName", typeof(String), typeof(FileSelector), new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
 
        /// <summary>
        /// Uses the Windows Forms filter syntax of description and pattern pairs separated by '|';
        /// the default offers every file.
        /// </summary>
        public static readonly DependencyProperty FileFilterProperty =
            DependencyProperty.Register("FileFilter", typeof(String), typeof(FileSelector), new PropertyMetadata("All Files(*.*)|*.*"));

        public static readonly DependencyProperty FileDialogTypeProperty =
            DependencyProperty.Register("FileDialogType", typeof(enFileDialogType), typeof(FileSelector),new UIPropertyMetadata(enFileDialogType.OpenFileDialog));
 


        public string LabelText
        {
            get { return GetValue(LabelTextProperty).ToString(); }
            set { SetValue(LabelTextProperty, value); }
        }

        public string ButtonText
        {
            get { return GetValue(ButtonTextProperty).ToString(); }
            set { SetValue(ButtonTextProperty, value); }
        }
        public string FileName
        {
            get { return GetValue(FileNameProperty).ToString(); }
            set { SetValue(FileNameProperty, value); }
        }
        public string FileFilter
        {
            get { return GetValue(FileFilterProperty).ToString(); }
            set { SetValue(FileFilterProperty, value); }
        }
        public enFileDialogType FileDialogType
        {
            get { return (enFileDialogType)GetValue(FileDialogTypeProperty); }
            set { SetValue(FileDialogTypeProperty, value); }
        }

        public FileSelector()
        {
            InitializeComponent();
        }

        private void btnBrowse_Click(object sender, RoutedEventArgs e)
        {

            FileDialog fileDial = null;
            // Both dialog classes derive from FileDialog, so the remaining steps set and show
            // either one the same way.
            switch (FileDialogType)
            {
                case enFileDialogType.OpenFileDialog:
                    fileDial = new OpenFileDialog();
                    break;                
                case enFileDialogType.SaveFileDialog:
                    fileDial = new SaveFileDialog();
                    break; 
            }

            // Seeding the dialog with the current path preselects the file name already chosen or
            // typed.
            fileDial.FileName = FileName;
            fileDial.Filter = FileFilter;            
            // Cancelling or closing the dialog leaves FileName unchanged; only an OK result writes
            // a new path.
            if (fileDial.ShowDialog() != DialogResult.OK)
                return;

            // Setting the dependency property pushes the picked path to any two-way binding
            // source.
            FileName=fileDial.FileName;
        }
    }
}
