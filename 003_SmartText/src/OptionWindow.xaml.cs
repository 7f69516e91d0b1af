/*
 * Lets the user pick the template, parameter and output encodings and the display language. The
 * choices are edited on a separate AppInfo bound to the grid, and only the OK button copies them
 * into the AppInfo shared with MainWindow. Closing any other way leaves the shared instance
 * unchanged.
 */
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;

namespace SmartText
{
    /// <summary>
    /// OptionWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class OptionWindow : Window
    {
        /// <summary>
        /// オプション画面で編集するアプリケーション情報
        /// </summary>
        public AppInfo Info { get; set; }

        /// <summary>
        /// メインウインドウと同じアプリケーション情報
        /// </summary>
        AppInfo _info;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public OptionWindow(AppInfo info)
        {
            InitializeComponent();

            //プルダウン選択部分の設定
            var encoding = Encoding.GetEncodings().OrderBy((ei) => ei.DisplayName).Select((ei) => ei.GetEncoding());
            cboTemplateEnc.ItemsSource = encoding;
            cboParamEnc.ItemsSource = encoding;
            cboOutputEnc.ItemsSource = encoding;
            cboLang.ItemsSource = ((App)Application.Current).LanguageList;

            //オプション画面データを作成して画面バインド
            Info = new AppInfo();
            // Only the four option values are copied; the file names stay empty in this copy
            // because this window does not edit them.
            Info.TemplateEncoding = info.TemplateEncoding;
            Info.ParamEncoding = info.ParamEncoding;
            Info.OutputEncoding = info.OutputEncoding;
            Info.LangInfo = info.LangInfo;
            grd.DataContext = Info;

            _info = info;
        }

        /// <summary>
        /// OKボタンのクリック
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            //言語が変わった場合
            if (Info.LangInfo.Lang != _info.LangInfo.Lang)
            {
                // The new language is taken over only when LoadLanguage returns true; otherwise
                // the old one stays and is saved on exit.
                if (App.LoadLanguage(Info.LangInfo.Lang))
                {
                    _info.LangInfo = Info.LangInfo;
                }
            }
            // Encodings are copied even when unchanged; MainWindow uses them at the next Generate
            // and saves them on close.
            _info.TemplateEncoding = Info.TemplateEncoding;
            _info.ParamEncoding = Info.ParamEncoding;
            _info.OutputEncoding = Info.OutputEncoding;
            Close();
        }
    }
}
