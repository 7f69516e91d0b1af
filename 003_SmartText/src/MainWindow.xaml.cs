/*
 * Runs the main window, which turns a template file plus an optional CSV, XML or Lua parameter
 * file into generated text using LuaTextTemplate. The constructor fills the shared AppInfo from
 * saved settings unless the program started with command-line arguments, then binds it to the
 * grid. Before each run, ValidSelectedFileRule checks the file names through the binding group.
 * Generate reads the template, converts the parameter file through GetParam, shows the result or
 * error and writes the output file. In command-line mode the window generates on load and closes
 * on success; otherwise settings are saved when it closes.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using LuaTextTemplate;
using System.IO;
using SmartText.Converter;
using System.Diagnostics;

namespace SmartText
{
    /// <summary>
    /// MainWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class MainWindow : Window
    {
        //出力テキストボックスへの表示最大数
        private const int MAX_TEXT_NUMBER = 20000;
        //LuaTextTemplateライブラリ
        private LuaTextTemplate.LuaTextTemplate _ltt = new LuaTextTemplate.LuaTextTemplate();
        //画面用情報
        private AppInfo _info;
        public MainWindow()
        {
            InitializeComponent();

            //前バージョンから設定を持ち越す
            if (Properties.Settings.Default.UpgradeRequired)
            {
                // Only on the first start of this version, so later starts keep their own values.
                Properties.Settings.Default.Upgrade();
                Properties.Settings.Default.UpgradeRequired = false;
                Properties.Settings.Default.Save();
            }
            //起動時に保存プロパティを読み込む
            Properties.Settings.Default.Reload();

            //言語変更
            App.LoadLanguage(Properties.Settings.Default.Lang);

            // The App object owns this AppInfo, and OptionWindow edits the same instance, so
            // encoding and language changes reach this window and the saved settings.
            _info = ((App)Application.Current).Info;
            if (!_info.HasCommandLineArgs)
            {
                //コマンドラインからの起動では無い場合、前回のデータで画面表示する
                _info.Template = Properties.Settings.Default.Template;
                _info.Param = Properties.Settings.Default.Param;
                _info.Output = Properties.Settings.Default.Output;
                // The default code page 0 gives the system's default ANSI encoding; a code page
                // with no matching encoding makes GetEncoding throw.
                _info.TemplateEncoding = Encoding.GetEncoding(Properties.Settings.Default.TemplateEncoding);
                _info.ParamEncoding = Encoding.GetEncoding(Properties.Settings.Default.ParamEncoding);
                _info.OutputEncoding = Encoding.GetEncoding(Properties.Settings.Default.OutputEncoding);
                // First throws if the saved Lang matches no entry in LanguageList.
                _info.LangInfo = ((App)Application.Current).LanguageList.Where((li) => li.Lang == Properties.Settings.Default.Lang).First();

                //画面位置
                var w = Properties.Settings.Default.WindowPosition;
                // Empty is the setting's default, so on the first start the window keeps its
                // initial size and position.
                if (!w.IsEmpty)
                {
                    this.Top = w.Top;
                    this.Left = w.Left;
                    this.Width = w.Width;
                    this.Height = w.Height;
                }
            }
            // Bound only now, as AppInfo does not notify changes to the file names set above.
            //AppInfoのデータ画面バインド
            grid.DataContext = _info;
        }

        /// <summary>
        /// 生成ボタンのクリック
        /// </summary>
        private void btnGenerate_Click(object sender, RoutedEventArgs e)
        {
            // A failed check stops the run before any file is read.
            if (CheckInput())
            {
                Generate();
            }
        }

        /// <summary>
        /// 生成
        /// </summary>
        private void Generate()
        {
            string sResult = null;
            string sParam = null;
            Stopwatch sw = new Stopwatch();
            try
            {
                sw.Start();

                //テンプレートファイル設定と、パラメータ有無設定
                _ltt.SetTemplate(File.ReadAllText(_info.Template, _info.TemplateEncoding));
                sParam = GetParam();
                bool isParam = _ltt.SetLuaParam(sParam);

                if (isParam)
                {
                    //生成
                    sResult = _ltt.Generate();
                }

                // Failure means either the parameter was rejected or Generate returned null; both
                // show the library's ErrorMessage in red.
                if (!isParam || sResult == null)
                {
                    //生成に失敗した場合
                    txtOutputText.Foreground = new SolidColorBrush(Colors.Red);
                    // The parameter text is appended only when it was accepted and is not blank,
                    // so a Lua error can be read against the converted CSV or XML data.
                    if (!isParam || string.IsNullOrWhiteSpace(sParam))
                    {
                        _info.OutputText = _ltt.ErrorMessage;
                    }
                    else
                    {
                        _info.OutputText = _ltt.ErrorMessage + "\r\n\r\nParameter:\r\n" + sParam;
                    }
                    _info.OutputSuccess = false;
                    MessageBox.Show(App.GetLanguageText("generate_ng"), Title, MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                else
                {
                    //生成に成功した場合
                    txtOutputText.Foreground = new SolidColorBrush(Colors.Black);
                    // Truncation applies only when an output file is set, since the full text is
                    // written there. For example, a 25000-character result shows its first 20000
                    // characters plus a note; without an output file the whole result is shown.
                    if (sResult.Length > MAX_TEXT_NUMBER && _info.Output != string.Empty)
                    {
                        //テキストボックスに最大文字列の20000文字だけを表示する
                        _info.OutputText = sResult.Substring(0, MAX_TEXT_NUMBER) + "\r\n" + App.GetLanguageText("see_output_file");
                    }
                    else
                    {
                        _info.OutputText = sResult;
                    }
                    //出力ファイルに文字列を書き出す
                    if (!string.IsNullOrEmpty(_info.Output))
                    {
                        // The write comes after the display update, so a write failure lands in
                        // the catch block and replaces the shown result with the exception text.
                        File.WriteAllText(_info.Output, sResult, _info.OutputEncoding);
                    }
                    _info.OutputSuccess = true;

                    //コマンドラインからの起動ではなく、成功した場合のみ表示
                    if (!_info.HasCommandLineArgs)
                    {
                        // The elapsed time covers reading, converting, generating and writing the
                        // file.
                        MessageBox.Show(App.GetLanguageText("generate_ok") + sw.Elapsed.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                //すべて例外の場合
                txtOutputText.Foreground = new SolidColorBrush(Colors.Red);
                _info.OutputText = ex.Message + "\r\n" + ex.StackTrace;

                _info.OutputSuccess = false;
                MessageBox.Show(App.GetLanguageText("generate_ng"), Title, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// 画面入力データのチェック
        /// </summary>
        /// <returns>チェックOKは true</returns>
        private bool CheckInput()
        {
            return fileBindingGroup.CommitEdit();
        }

        /// <summary>
        /// 入力検証エラー発生時の処理
        /// </summary>
        private void grid_Error(object sender, ValidationErrorEventArgs e)
        {
            //エラーが追加された場合のみ処理する
            if (e.Action == ValidationErrorEventAction.Added)
            {
                // Clearing the flag ensures that a validation error never counts as success,
                // including in a command-line run.
                _info.OutputSuccess = false;
                MessageBox.Show(e.Error.ErrorContent.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// パラメータを取得する
        /// </summary>
        private string GetParam()
        {
            // Stays empty when no parameter file is set or its extension is not .csv, .xml or
            // .lua, so the template runs without parameter data.
            string sParam = string.Empty;
            
            //パラメータファイルの拡張子を大文字にする
            switch (Path.GetExtension(_info.Param).ToUpper())
            {
                 case ".CSV":
                    //CSVファイルの場合、Luaデータに変換する
                    sParam = CSVToLua.ConvertToLua(_info.Param, _info.ParamEncoding);
                    break;
                 case ".XML":
                    //XMLファイルの場合、Luaデータに変換する
                    sParam = XMLToLua.ConvertToLua(_info.Param, _info.ParamEncoding);
                    break;
                 case ".LUA":
                    //Luaファイルの場合、ファイルの文字列をパラメータとして使用する
                    sParam = File.ReadAllText(_info.Param, _info.ParamEncoding);
                    break;
            }
            return sParam;
        }

        /// <summary>
        /// 画面を閉じた時のイベント
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            //画面設定を保存する
            if (!_info.HasCommandLineArgs)
            {
                //コマンドラインからの起動ではない場合のみ保存する
                Properties.Settings.Default.Param = _info.Param;
                Properties.Settings.Default.Template = _info.Template;
                Properties.Settings.Default.Output = _info.Output;
                // RestoreBounds keeps the normal size and position even when the window is closed
                // maximized or minimized.
                Properties.Settings.Default.WindowPosition = RestoreBounds;
                // Encodings are stored as code page numbers, which the constructor turns back into
                // Encoding objects.
                Properties.Settings.Default.TemplateEncoding = _info.TemplateEncoding.CodePage;
                Properties.Settings.Default.ParamEncoding = _info.ParamEncoding.CodePage;
                Properties.Settings.Default.OutputEncoding = _info.OutputEncoding.CodePage;
                Properties.Settings.Default.Lang = _info.LangInfo.Lang;
                Properties.Settings.Default.Save();
            }
        }

        /// <summary>
        /// 設定ボタンのクリック処理
        /// </summary>
        private void btnOption_Click(object sender, RoutedEventArgs e)
        {
            //オプションウインドウ
            var optWin = new OptionWindow(_info);
            // ShowDialog blocks until the option window closes; that window writes its changes
            // straight into _info.
            optWin.ShowDialog();
        }

        /// <summary>
        /// 画面表示時のイベント処理
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (_info.HasCommandLineArgs)
            {
                //コマンドラインモードの場合、処理を実行して成功したら閉じる
                btnGenerate_Click(null, null);
                // A validation failure or a generation error leaves OutputSuccess false, so the
                // window stays open and shows the problem.
                if (_info.OutputSuccess)
                {
                    Close();
                }
            }
        }

        private void btnAbout_Click(object sender, RoutedEventArgs e)
        {
            //Aboutウインドウ
            var about = new About();
            about.ShowDialog();
        }
    }
    /// <summary>
    /// 生成時のファイルの有無チェッククラス
    /// </summary>
    class ValidSelectedFileRule : ValidationRule
    {
        public override ValidationResult Validate(object value, System.Globalization.CultureInfo cultureInfo)
        {
            // The binding group itself is the value under validation; its first item is the
            // AppInfo bound to the grid.
            var bg = (BindingGroup)value;

            var info = bg.Items[0] as AppInfo;
            // BindingGroup.GetValue returns the proposed values from the inputs, not the values
            // already stored in AppInfo.
            var template = bg.GetValue(info, "Template").ToString();
            var param = bg.GetValue(info, "Param").ToString();
            var output = bg.GetValue(info, "Output").ToString();

            // The checks run in order and only the first failure is reported: template empty,
            // template missing, parameter set but missing, and, in command-line mode only, output
            // empty. An empty parameter passes.
            if (string.IsNullOrEmpty(template))
            {
                return new ValidationResult(false, App.GetLanguageText("template_empty_check"));
            }
            else if (!File.Exists(template))
            {
                return new ValidationResult(false, App.GetLanguageText("template_exist_check"));
            }
            else if (!string.IsNullOrEmpty(param) && !File.Exists(param))
            {
                return new ValidationResult(false, App.GetLanguageText("parameter_exist_check"));
            }
            else if (info.HasCommandLineArgs && string.IsNullOrEmpty(output))
            {
                //コマンドライン引数で出力ファイルが空
                return new ValidationResult(false, App.GetLanguageText("output_empty_check"));
            }
            else
            {
                return ValidationResult.ValidResult;
            }
        }
    }
}
