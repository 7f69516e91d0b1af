/*
 * Handles application startup: positional command-line arguments fill the shared AppInfo, the
 * Language folder's XAML files are listed as selectable languages, and then the main window runs
 * modally. The window's result, Info.OutputSuccess, becomes the process exit code. LoadLanguage
 * swaps a language dictionary into the application resources, which GetLanguageText then reads by
 * key.
 */
using System.Collections.Generic;
using System.Windows;
using System.IO;
using System.Windows.Markup;
using System.Linq;
using WinForm = System.Windows.Forms;
using System.Text;

namespace SmartText
{
	/// <summary>
	/// App.xaml의 상호 작용 논리
	/// </summary>
	public partial class App : Application
	{
		public AppInfo Info { get; set; }
		public List<LangInfo> LanguageList { get; set; }

		private void Application_Startup(object sender, StartupEventArgs e)
		{
			Info = new AppInfo();

			if(e.Args.Length > 0) {
				SetInfo(e);
			}
			FillLanguageList();

			new MainWindow().ShowDialog();

			// ShowDialog blocks until the main window closes, so the exit code is 0 only if
			// OutputSuccess was set to true by then, otherwise 1.
			Shutdown(Info.OutputSuccess ? 0 : 1);
		}

		private void FillLanguageList()
		{
			string dirName = string.Format("{0}\\Language\\", WinForm.Application.StartupPath);
			LanguageList = new List<LangInfo>();

			// Each file must load as a ResourceDictionary with a "lang" entry; its file name
			// without extension becomes Lang, the name LoadLanguage expects.
			foreach (var filepath in Directory.GetFiles(dirName, "*.xaml")) {
				ResourceDictionary dic;
				using (var stream = File.OpenRead(filepath))
					dic = XamlReader.Load(stream) as ResourceDictionary;
				var li = new LangInfo {
						 Language = dic["lang"].ToString(),
						 Lang = Path.GetFileNameWithoutExtension(filepath)
					 };
				LanguageList.Add(li);
			}
			LanguageList = LanguageList.OrderBy(li => li.Language).ToList();
		}

		/// <summary>
		/// Arguments are positional: template, param, output, then three code pages. A non-numeric
		/// code page leaves that encoding unset while later ones still parse.
		/// </summary>
		private void SetInfo(StartupEventArgs e)
		{
			int cnt = e.Args.Length;
			Info.HasCommandLineArgs = true;

			// Always true here, since SetInfo runs only when at least one argument exists.
			if(cnt >= 1)
				Info.Template = e.Args[0];
			if(cnt >= 2)
				Info.Param = e.Args[1];
			if(cnt >= 3)
				Info.Output = e.Args[2];

			int codepage;
			if(cnt >= 4 && int.TryParse(e.Args[3], out codepage))
				Info.TemplateEncoding = Encoding.GetEncoding(codepage);
			if(cnt >= 5 && int.TryParse(e.Args[4], out codepage))
				Info.ParamEncoding = Encoding.GetEncoding(codepage);
			if(cnt >= 6 && int.TryParse(e.Args[5], out codepage))
				Info.OutputEncoding = Encoding.GetEncoding(codepage);
		}

		public class LangInfo
		{
			public string Language { get; set; }
			public string Lang { get; set; }
		}

		public static string GetLanguageText(string key)
		{
			return Current.FindResource(key).ToString();
		}
		public static bool LoadLanguage(string lang)
		{
			string dir = string.Format("{0}\\Language\\", WinForm.Application.StartupPath);
			string path = dir + lang + ".xaml";
			if(File.Exists(path) == false) {
				MessageBox.Show(string.Format("Cannot find language file {0}", path), Current.MainWindow.Title, MessageBoxButton.OK, MessageBoxImage.Hand);
				return false;
			}
			ResourceDictionary dict;
			using (var stream = File.OpenRead(path))
				dict = XamlReader.Load(stream) as ResourceDictionary;
			// Index 0 is kept and the entry at index 1 is removed before appending, so with two
			// entries the previous language dictionary is replaced rather than stacked.
			if(Current.Resources.MergedDictionaries.Count > 1)
				Current.Resources.MergedDictionaries.RemoveAt(1);
			Current.Resources.MergedDictionaries.Add(dict);

			return true;
		}
	}
}
