/*
 * Reads a CSV file whose first record holds column names and turns it into Lua source text. The
 * text is a variable named after the file without its extension, assigned a table that holds one
 * inner table per data row, mapping each column name to that row's field. Numeric fields are
 * written bare and other fields as escaped single-quoted strings. MainWindow.GetParam hands the
 * result to the template engine as its parameter text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using LumenWorks.Framework.IO.Csv;
using System.IO;

namespace SmartText.Converter
{
    /// <summary>
    /// CSVファイルの読み込み・LUA形式への変換
    /// </summary>
    class CSVToLua
    {
        /// <summary>
        /// テーブル開始文字列
        /// </summary>
        private const string SRC_START = "{0} = \r\n";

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
        /// CSVファイルからDictionary型の文字列に変換する。
        /// CSV -> Dictionary -> String
        /// </summary>
        public static string ConvertToLua(string sFileName, Encoding enc)
        {
            // The true argument makes the reader treat the first record as the header row rather
            // than as data.
            using (var csv = new CsvReader(new StreamReader(sFileName, enc), true))
            {
                var sb = new StringBuilder();
                var headers = csv.GetFieldHeaders();
                // Example: for data/items.csv the text starts with "items = " and a line break.
                sb.AppendFormat(SRC_START, Path.GetFileNameWithoutExtension(sFileName));
                sb.AppendLine(SRC_BRACE_START);
                foreach (string[] row in csv)
                {
                    sb.AppendLine(Indent(4) + SRC_BRACE_START);
                    // The column count comes from the headers, so each row is expected to have at
                    // least as many fields as there are headers.
                    for (int count = 0; count < headers.Length; count++)
                    {
                        // With header Name, the value 42 gives ['Name'] = 42, and the value abc
                        // gives ['Name'] = 'abc',.
                        sb.AppendLine(Indent(8)
                            + string.Format(SRC_CONTENT, EscapeString(headers[count]), GetValue(row[count]))
                        );
                    }
                    // Lua table constructors accept a trailing comma, so the last row needs no
                    // special case.
                    sb.AppendLine(Indent(4) + SRC_BRACE_END + ",");
                }
                sb.AppendLine(SRC_BRACE_END);
                return sb.ToString();
            }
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
            // Fields that Lua reads as the same number are written unquoted, e.g. 42 stays 42 while
            // abc, 1,000, +81 and NaN become quoted strings.
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out d)
                && !double.IsNaN(d) && !double.IsInfinity(d) && !value.TrimStart().StartsWith("+"))
            {
                //数値変換に成功した場合 => 数値であることを返す
                return value;
            }
            else
            {
                //文字列の場合 => 「シングルクォーテーション」で括られることを返す
                return "'" + EscapeString(value) + "'";
            }
        }

        /// <summary>
        /// Lua文字列リテラル内で使えるようにエスケープする。
        /// </summary>
        private static string EscapeString(string value)
        {
            // Backslashes are doubled first, so the backslashes inserted by the later replacements
            // are not doubled again: it's becomes it\'s, not it\\'s. A null value yields an empty
            // string.
            return (value ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
        }
    }
}
