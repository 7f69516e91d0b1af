// Stand-in for LumenWorks' CSV reader, which no registry serves: only what SmartText's CSVToLua calls,
// with the parsing (quoted fields, doubled quotes, line breaks in a field) handed on to the served
// CsvHelper.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using CsvHelper;

namespace LumenWorks.Framework.IO.Csv
{
    /// <summary>
    /// Enumerates one string[] per data row; with hasFieldHeaders the first row is the header row.
    /// </summary>
    public class CsvReader : IEnumerable<string[]>, IDisposable
    {
        private readonly CsvParser _parser;
        private readonly string[] _headers = new string[0];

        public CsvReader(TextReader reader, bool hasFieldHeaders)
        {
            _parser = new CsvParser(reader, CultureInfo.InvariantCulture);
            if (hasFieldHeaders && _parser.Read())
                _headers = _parser.Record;
        }

        public string[] GetFieldHeaders()
        {
            return _headers;
        }

        public IEnumerator<string[]> GetEnumerator()
        {
            while (_parser.Read())
                yield return _parser.Record;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Dispose()
        {
            _parser.Dispose();
        }
    }
}
