/*
 * Declares three receivers. INodeSink takes IDataNode2 instances. IResultSink takes string-keyed
 * booleans, IResultSet values and numbered messages. IParserHandler binds a SqlParser, takes
 * QueryParameter lists for a parser, and exposes int codes, exceptions and parameter lists by int
 * index, with GetCount and Clear.
 */
using System;
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface INodeSink

    {

        void Accept(IDataNode2 p0);


    }


    internal interface IResultSink

    {

        void SetBool(string p0, bool p1);


        void SetToggle(string p0, bool p1);


        void AddResult(string p0, IResultSet p1);


        void ReplaceResult(string p0, IResultSet p1);


        void RemoveResult(string p0, IResultSet p1);


        void SetMessage(int p0, string p1);


    }


    internal interface IParserHandler

    {

        void BindParser(SqlParser p0);


        void AddParameters(SqlParser p0, ItemList<QueryParameter> p1);


        void Clear();


        int[] GetCodes();


        int GetCodeAt(int p0);


        Exception GetError(int p0);


        ItemList<QueryParameter> GetParameters(int p0);


        int GetCount();


    }
}
