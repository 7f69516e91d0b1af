/*
 * Loads an XML file and turns its root element into Lua source: a variable named after the root,
 * assigned a table built by walking the tree recursively. Attributes and childless elements become
 * name = value entries. Elements with attributes or children become nested named tables. Repeated
 * sibling names become one named array of their values or tables. Values pass through GetValue,
 * which leaves numbers bare and quotes everything else. MainWindow uses the result as the
 * parameter text for .xml files.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.IO;

namespace SmartText.Converter
{
    /// <summary>
    /// XMLファイルの読み込み・LUA形式への変換
    /// </summary>
    class XMLToLua
    {
        /// <summary>
        /// テーブル開始文字列
        /// ex) hoge =
        /// </summary>
        private const string SRC_START = "{0} = ";

        /// <summary>
        /// 要素名のテーブル開始文字列
        /// ex) ['hage'] =
        /// </summary>
        private const string SRC_ELEMENT_START = "['{0}'] = ";

        /// <summary>
        /// テーブル開始カッコ
        /// </summary>
        private const string SRC_BRACE_START = "{";

        /// <summary>
        /// テーブル終了カッコ
        /// </summary>
        private const string SRC_BRACE_END = "}";

        /// <summary>
        /// １行分のテーブル内容
        /// </summary>
        private const string SRC_CONTENT = "['{0}'] = {1},";

        /// <summary>
        /// XMLのファイルからDictionary型の文字列に変換する。
        /// XML -> Dictionary -> String
        /// </summary>
        public static string ConvertToLua(string sFileName, Encoding enc)
        {
            using (var sr = new StreamReader(sFileName, enc))
            {
                var sb = new StringBuilder();
                // DTDs are parsed so that entity references can be expanded. The null resolver
                // stops external DTDs and entities from being fetched. Ignoring whitespace drops
                // indentation-only text nodes between elements.
                var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Parse, XmlResolver = null, IgnoreWhitespace = true };
                var xe = XDocument.Load(XmlReader.Create(sr, settings)).Root;

                // Only the local name is used, so a prefixed root such as <ns:config> yields
                // "config = ".
                sb.AppendLine(string.Format(SRC_START, xe.Name.LocalName));
                sb.AppendLine(SRC_BRACE_START);

                sb.Append(ParseChildToLua(xe));

                sb.AppendLine(SRC_BRACE_END);
                return sb.ToString();
            }
        }

        /// <summary>
        /// XML要素の再帰処理
        /// </summary>
        /// <param name="xe">XML要素</param>
        /// <returns>XMLファイルの記述内容</returns>
        private static string ParseChildToLua(XElement xe, int indent = 0)
        {
            // Returns only the entries inside the element's table; callers write the enclosing
            // braces, which lets the root and nested elements share this method.
            var sb = new StringBuilder();

            // Holds the names already written as arrays, so the second and later siblings of a
            // repeated name are skipped rather than written again.
            var lstElement = new HashSet<string>();

            //属性を設定
            foreach (var ae in xe.Attributes())
            {
                sb.AppendLine(Indent(indent+4)
                     + string.Format(SRC_CONTENT, ae.Name.LocalName, GetValue(ae.Value))
                     );
            }

            //子エレメントを設定
            foreach (var ele in xe.Elements())
            {
                // An array is written where the first element of its name occurs, e.g.
                // <a/><b/><a/> writes the a array before b.
                if (!lstElement.Contains(ele.Name.LocalName))
                {
                    //同名のエレメントがあるか
                    var eleArray = xe.Elements(ele.Name);
                    // Two or more siblings with one name form a Lua array:
                    // <item>1</item><item>x</item> becomes ['item'] = { 1, 'x', }, with each part
                    // on its own line.
                    if (eleArray.Count() > 1)
                    {
                        sb.AppendLine(Indent(indent+4)
                            + string.Format(SRC_ELEMENT_START, ele.Name.LocalName)
                            );
                        sb.AppendLine(Indent(indent+4) + SRC_BRACE_START);

                        foreach (var eleSub in xe.Elements(ele.Name))
                        {
                            // An item with attributes or children becomes an unnamed table inside
                            // the array; the recursive call gets indent + 8, so its entries land
                            // at indent + 12.
                            if (eleSub.HasElements || eleSub.HasAttributes)
                            {
                                //子エレメントが存在する場合
                                sb.AppendLine(Indent(indent + 8) + SRC_BRACE_START);
                                sb.Append(ParseChildToLua(eleSub, indent + 8));
                                sb.AppendLine(Indent(indent + 8) + SRC_BRACE_END + ",");
                            }
                            else if (eleSub.Value != null)
                            {
                                //自エレメントのみ存在する場合
                                sb.AppendLine(Indent(indent + 8) + GetValue(eleSub.Value) + ",");
                            }
                        }
                        sb.AppendLine(Indent(indent + 4) + SRC_BRACE_END + ",");
                        lstElement.Add(ele.Name.LocalName);
                    }
                    else if (ele.HasElements || ele.HasAttributes)
                    {
                        //子エレメントが存在する場合
                        sb.AppendLine(Indent(indent + 4)
                            + string.Format(SRC_ELEMENT_START, ele.Name.LocalName)
                            );
                        sb.AppendLine(Indent(indent + 4) + SRC_BRACE_START);
                        // Any text directly inside an element that has attributes or children is
                        // not written, e.g. <p x="1">hi</p> gives ['p'] = { ['x'] = 1, }.
                        sb.Append(ParseChildToLua(ele, indent + 4));
                        sb.AppendLine(Indent(indent + 4) + SRC_BRACE_END + ",");
                    }
                    else if (ele.Value != null)
                    {
                        //自エレメントのみ存在する場合
                        sb.AppendLine(Indent(indent + 4)
                            + string.Format(SRC_CONTENT, ele.Name.LocalName, GetValue(ele.Value))
                            );
                    }
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// インデントを作る
        /// </summary>
        private static string Indent(int count)
        {
            return new string(' ', count);
        }

        /// <summary>
        /// 値の数値とStringを判別して、変換する。
        /// </summary>
        private static string GetValue(string value)
        {
            double d;
            // Only values that Lua reads as the same number are written unquoted; 1,5, +81, NaN and
            // Infinity become quoted strings.
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out d)
                && !double.IsNaN(d) && !double.IsInfinity(d) && !value.TrimStart().StartsWith("+"))
            {
                //数値変換に成功した場合 => 数値であることを返す
                return value;
            }
            else
            {
                //文字列の場合 => 「シングルクォーテーション」で括られることを返す
                var escaped = (value ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
                // The escaping matches CSVToLua.EscapeString, so a'b becomes 'a\'b'.
                return "'" + escaped + "'";
            }
        }
    }
}
