/*
 * Writes sample CSV and XML files into fresh temporary folders, converts each to a Lua parameter
 * string, renders it through a LuaTextTemplate and compares the exact text produced. Render
 * asserts that the template and the parameter are both accepted before generating, and reports the
 * template's error message when the parameter is refused.
 */
using System.IO;
using System.Text;
using SmartText.Converter;
using Xunit;

namespace SmartText.Tests
{
    /// <summary>
    /// Each parameter file goes through its converter, then LuaTextTemplate, as MainWindow.Generate
    /// joins them.
    /// </summary>
    public class ConverterTest
    {
        private static string Render(string sParam, string sTemplate)
        {
            var ltt = new LuaTextTemplate.LuaTextTemplate();
            Assert.True(ltt.SetTemplate(sTemplate));
            Assert.True(ltt.SetLuaParam(sParam), ltt.ErrorMessage);
            return ltt.Generate();
        }

        private static string WriteFile(string name, string text)
        {
            // The random subfolder lets the file keep the name the template relies on, such as
            // items for items.csv, without clashing with other runs.
            var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            var path = Path.Combine(dir, name);
            File.WriteAllText(path, text, Encoding.UTF8);
            return path;
        }

        [Fact]
        public void CsvRowsReachTheTemplateByHeader()
        {
            // Covers a quoted comma, doubled quotes, and values like NaN, +81 and 1,000 that must
            // come out exactly as written.
            var path = WriteFile("items.csv", "id,name,note\r\n1,Apple,\"red, sweet\"\r\n2,Pear,\"it's \"\"green\"\"\"\r\nNaN,+81,\"1,000\"\r\n");

            var result = Render(CSVToLua.ConvertToLua(path, Encoding.UTF8),
                "#{for r in enum(items) do}\r\n${r.id}:${r.name}:${r.note}\r\n#{end}");

            Assert.Equal("1:Apple:red, sweet\r\n2:Pear:it's \"green\"\r\nNaN:+81:1,000\r\n", result);
        }

        [Fact]
        public void XmlElementsAndAttributesReachTheTemplateByName()
        {
            // Repeated item elements become a list for enum, while attributes and child elements
            // are both reached by name.
            var path = WriteFile("data.xml",
                "<data version=\"2\" ratio=\"1,5\"><item>a</item><item>b</item><owner kind=\"person\"><name>Ann</name></owner><title>Infinity</title></data>");

            var result = Render(XMLToLua.ConvertToLua(path, Encoding.UTF8),
                "${data.version} ${data.ratio} #{for i in enum(data.item) do}${i} #{end}${data.owner.kind} ${data.owner.name} ${data.title}");

            Assert.Equal("2 1,5 a b person Ann Infinity", result);
        }
    }
}
