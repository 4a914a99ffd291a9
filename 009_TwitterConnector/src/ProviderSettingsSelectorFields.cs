using System;
using System.Collections;

namespace Twitter.Connector;

/// <summary>
/// The rest of ProviderSettingsSelector: its tables and the walk over the chosen one, record by
/// record (Current is the record's 12 fields).
/// </summary>
internal partial class ProviderSettingsSelector
{
    private string[] Primary;
    private string[] Secondary;
    private string[] Tertiary;
    private string[] Extra;
    private string[] Fallback;
    private string[] sourceItems;
    private string currentValue;
    private int currentIndex;
    private bool finished;

    public object Current
    {
        get
        {
            string[] record = new string[12];
            Array.Copy(sourceItems, currentIndex, record, 0, 12);
            return record;
        }
    }

    public bool MoveNext()
    {
        if (sourceItems == null)
            return false;
        currentIndex += 12;
        return currentIndex + 12 <= sourceItems.Length;
    }

    public void Reset()
    {
        currentIndex = -12;
    }
}
