// What DelimitedDataAccess (CREATE TABLE and INSERT written as lines of a delimited file) uses,
// written from its calls: the file it writes, the answer to a statement and the line writer.
namespace RssDataProvider
{
    using System;
    using System.IO;
    using System.Text;
    using EvdeFen.Sql;

    /// <summary>A view a data-access layer holds by name.</summary>
    internal sealed class ViewEntry
    {
    }

    /// <summary>The file a delimited layer writes: NeedsCreate when it is not there, Create makes it (and its folder).</summary>
    internal sealed class FileSession
    {
        private readonly string path;

        public FileSession(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new FtpException("DelimitedFile", "No file name was given (filename).");
            }
            this.path = path;
        }

        public bool NeedsCreate() => !File.Exists(path);

        public void Create()
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(path));
            Directory.CreateDirectory(folder);
            File.WriteAllBytes(path, new byte[0]);
        }
    }

    /// <summary>A result with columns (named Column1 ...) and no rows.</summary>
    internal sealed class EmptyResultSet : IResultSet
    {
        private readonly ColumnInfo[] columns;

        public EmptyResultSet(int columnCount)
        {
            columns = new ColumnInfo[columnCount];
            for (int i = 0; i < columnCount; i++)
            {
                columns[i] = new ColumnInfo("Column" + (i + 1), "Column" + (i + 1));
            }
        }

        public bool Previous() => false;
        public bool Next() => false;
        public bool Absolute(int row) => false;
        public void Close() { }
        public ColumnInfo[] GetMetadata() => columns;
        public object GetValue(int colIndex) => throw new InvalidOperationException("No current row.");
        public object GetValue(int colIndex, int dataType) => GetValue(colIndex);
        public int GetColumnCount() => columns.Length;
        public int GetRowsAffected() => -1;
        public void AddNextPageWatcher(INextPageWatcher watcher) { }
    }
}
