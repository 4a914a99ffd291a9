/*
 * Declares four contracts around nodes and byte output. IDataNodeLoader either returns an
 * IDataNode2 array from Fetch or registers an IDataNodeListener through Subscribe. The listener's
 * Notify takes the same array type. IBinaryWriter takes byte arrays with text and int arguments,
 * and IValueHolder exposes three object values.
 */
namespace SharePointProvider

{
    internal interface IDataNodeListener

    {

        void Notify(IDataNode2[] p0);


    }


    internal interface IDataNodeLoader

    {

        /// <summary>
        /// Subscribe takes the same string and node arguments as Fetch, plus the listener that will
        /// receive IDataNode2 arrays.
        /// </summary>
        void Subscribe(string p0, IDataNode2 p1, IDataNodeListener p2);


        IDataNode2[] Fetch(
   string p0,
   IDataNode2 p1);


    }


    internal interface IBinaryWriter

    {

        void WriteChunk(
   byte[] p0,
   string p1,
   string p2,
   string p3,
   int p4,
   int p5);


        void WriteRecord(
   byte[] p0,
   string p1,
   string p2,
   string p3,
   bool p4);


        void WriteHeader(int p0, string p1);


        void WriteField(
   string p0,
   int p1,
   string p2,
   int p3);


        void WriteFooter(string p0);


    }


    internal interface IValueHolder

    {

        object Current();


        object Original();


        object Fallback();


    }
}
