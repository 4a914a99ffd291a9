namespace FacebookConnector
{
    /// <summary>
    /// Run and Invoke overloads each add one argument: input, then sink, then output.
    /// </summary>
    internal interface ActionContext
    {
        ColumnInfo GetInput();
        /// <summary>
        /// The operations call an input by name Bm (GetValue) and the input row FH (GetInput).
        /// </summary>
        string Bm(string str);
        ColumnInfo FH();
        /// <summary>
        /// Ba sets an output value (SetValue) and Fl pushes the output row.
        /// </summary>
        void Ba(string str, string str2);
        void Fl();
        /// <summary>
        /// Fd makes a new empty row, Fc gives the output row (GetOutput), Fe the current item
        /// (GetCurrent).
        /// </summary>
        ColumnInfo Fd();
        ColumnInfo Fc();
        ColumnInfo Fe();
        ColumnInfo GetOutput();
        ColumnInfo GetSettings();
        int GetInt(string str);
        string GetValue(string str);
        string GetValue(string str, int i);
        void SetValue(string str, string str2);
        void SetValue(string str, string str2, int i);
        void Remove(string str);
        ColumnInfo GetCurrent();
        void Reset();
        void AddValue(string str, string str2);
        string Resolve(string str);
        object GetObject(string str);
        /// <summary>
        /// Only this Invoke overload names the operation by string.
        /// </summary>
        ColumnInfo[] Invoke(string str, ColumnInfo input, ColumnInfo output);
        void Run(IOperation operation);
        void Run(IOperation operation, ColumnInfo input);
        void Run(IOperation operation, ColumnInfo input, IRowSink sink);
        void Run(IOperation operation, ColumnInfo input, IRowSink sink, ColumnInfo output);
        ColumnInfo[] Invoke(IOperation operation, ColumnInfo input);
        ColumnInfo[] Invoke(IOperation operation, ColumnInfo input, ColumnInfo output);
        /// <summary>
        /// Open takes either an operation or a name, and returns a cursor for reading rows one at a
        /// time.
        /// </summary>
        IRecordCursor Open(IOperation operation, ColumnInfo input);
        IRecordCursor Open(string str, ColumnInfo input);
    }
}
