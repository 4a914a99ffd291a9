/*
 * Tracks row count and the last row's key value to control paging over a URL. Initialize reads the
 * key attribute (default "Id"), the URL parameter name and the page size (default -1). ProcessRow
 * stores the key of each row, so the last one wins. OnRow counts rows, and HasRows reports the
 * resulting isPaged flag. OnStart puts the stored key into the "url" input and hands the result to
 * the "pageprovider" object through aT.
 */
using EvdeFen.Sql;
using System;

namespace GoogleSheets
{
    class PagedUrlTransform : RowProcessor
    {
        public override void Initialize(IRequestContext a)
        {
            string text = ErrorContext.YI(a.GetInput("KeyAttr"), "Id");
            this.keyAttribute = text;
            this.urlParam = a.GetInput("UrlParam");
            this.rowCount = 0;
            this.pageSize = ErrorContext.ToInt(a.GetInput(PageSizeKey), -1);
            this.isPaged = !ErrorContext.ToBool(a.GetInput("isSingleRow"), false);
        }

        public override void OnRow(Item a)
        {
            // With the default page size -1, the flag turns true on the first row; with 100, it
            // stays false until the 100th row.
            this.isPaged = ++this.rowCount >= this.pageSize;
        }

        public override void ProcessRow(Item a)
        {
            this.keyValue = a.GetEntry(this.keyAttribute);
        }

        public override void OnStart(IRequestContext a)
        {
            string text = a.GetInput("url");
            bool flag = !ErrorContext.fY(this.keyValue);
            if (flag)
            {
                string str = "&" + this.urlParam + "=";
                int num = text.IndexOf(str);
                string urlstr = "";
                bool flag2 = num > 0;
                if (flag2)
                {
                    // Everything after the old value is dropped, so "x?a=1&p=5&b=2" with parameter
                    // p and key 9 becomes "x?a=1&p=9".
                    urlstr = StringHelper.Substring(text, 0, num + str.Length) + this.keyValue;
                }
                else
                {
                    // When the parameter is absent, it is appended, giving "x?a=1&p=9".
                    urlstr = text + str + this.keyValue;
                }
                PageProvider pk = (PageProvider)a.GetObject("pageprovider");
                pk.aT(urlstr);
            }
        }

        public override bool HasRows()
        {
            bool flag = this.isPaged;
            return flag;
        }

        internal bool isPaged = true;

        private static string PageSizeKey = "transform:pageSize";

        private string keyValue;

        private string keyAttribute;

        private string urlParam;

        private int pageSize;

        private int rowCount;
    }
}
