// Stand-in for LumenWorks.Framework.IO.Csv, which no registry serves, with only the members that
// this repository calls: it hands on to CsvHelper's data reader. An empty file reads as no rows.
using System.Data;
using System.Globalization;
using System.IO;
using CsvHelper.Configuration;

namespace LumenWorks.Framework.IO.Csv
{
    public class CsvReader : CsvHelper.CsvDataReader, IDataReader
    {
        private readonly bool empty;

        public CsvReader(TextReader reader, bool hasHeaders) : this(reader, hasHeaders, reader.Peek() < 0)
        {
        }

        private CsvReader(TextReader reader, bool hasHeaders, bool empty)
            : base(new CsvHelper.CsvReader(reader, new CsvConfiguration(CultureInfo.InvariantCulture) { HasHeaderRecord = hasHeaders && !empty }))
        {
            this.empty = empty;
        }

        // CsvHelper's reader finds no header in an empty file, and without one it gives a row.
        public new bool Read() => !empty && base.Read();
    }
}
