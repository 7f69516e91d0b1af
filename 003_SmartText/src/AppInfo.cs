using System.ComponentModel;
using System.Text;

namespace SmartText
{
    /// <summary>
    /// アプリケーション用に設定された各要素
    /// </summary>
    public class AppInfo : INotifyPropertyChanged
    {
        /// <summary>
        /// 変更通知イベント
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// コマンドライン引数があるかどうか
        /// true => コマンドライン引数有り
        /// </summary>
        public bool HasCommandLineArgs { get; set; }
        /// <summary>
        /// テンプレートファイル
        /// </summary>
        public string Template { get; set; }
        /// <summary>
        /// パラメータファイル
        /// </summary>
        public string Param { get; set; }
        /// <summary>
        /// 出力ファイル
        /// </summary>
        public string Output { get; set; }
        /// <summary>
        /// 出力内容
        /// </summary>
        private string _outputText;
        public string OutputText
        {
            get
            {
                return _outputText;
            }
            // Only OutputText raises PropertyChanged; other properties set from code do not
            // refresh their bindings.
            set
            {
                //出力内容専用でイベントを発生させる。
                _outputText = value;
                OnPropertyChanged(new PropertyChangedEventArgs("OutputText"));
            }
        }

        /// <summary>
        /// テンプレートファイルのエンコーディング
        /// </summary>
        public Encoding TemplateEncoding { get; set; }
        /// <summary>
        /// パラメータのエンコーディング
        /// </summary>
        public Encoding ParamEncoding { get; set; }
        /// <summary>
        /// 出力ファイルのエンコーディング
        /// </summary>
        public Encoding OutputEncoding { get; set; }
        /// <summary>
        /// 言語
        /// </summary>
        public App.LangInfo LangInfo { get; set; }

        /// <summary>
        /// 出力ファイルへの出力に成功したかどうか
        /// </summary>
        public bool OutputSuccess { get; set; }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public AppInfo()
        {
            // Empty strings rather than null let the validation rule call ToString on the bound
            // values.
            Template = Param = Output = OutputText = string.Empty;
            // Encoding.Default is the system ANSI code page, matching a stored code page of 0.
            TemplateEncoding = ParamEncoding = OutputEncoding = Encoding.Default;
        }

        /// <summary>
        /// プロパティ変更イベントを発行する。
        /// </summary>
        public void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, e);
            }
        }
    }
}
