/*
 * Loads every XAML file in the Language folder under the test's base directory and checks that the
 * English one is among them. It also checks that each file is a WPF ResourceDictionary whose x:Key
 * values include every listed key.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace SmartText.Tests
{
    public class LanguageTest
    {
        /// <summary>
        /// App.GetLanguageText throws on a key that the loaded language file lacks.
        /// </summary>
        [Fact]
        public void EachLanguageFileHoldsEveryKeyTheCodeReads()
        {
            XNamespace wpf = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var files = Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Language"), "*.xaml");
            Assert.Contains(files, f => Path.GetFileName(f) == "LangEnglish.xaml");

            foreach (var file in files)
            {
                var root = XDocument.Load(file).Root;
                Assert.Equal(wpf + "ResourceDictionary", root.Name);
                // An element without x:Key yields null here, which never matches a listed key.
                var keys = root.Elements().Select(e => (string)e.Attribute(x + "Key")).ToList();
                foreach (var key in new[] { "lang", "generate_ok", "generate_ng", "see_output_file", "template_empty_check",
                    "template_exist_check", "parameter_exist_check", "output_empty_check" })
                    Assert.Contains(key, keys);
            }
        }
    }
}
