using System;
using System.Data;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Globalization;
using System.Threading;
using System.Security.Cryptography;
using System.Diagnostics;
using System.Drawing.Design;
using System.IO.Compression;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Runtime.Serialization;
using System.CodeDom.Compiler;
using System.Management;


namespace FacebookConnector {
  #pragma warning restore 109 
  internal class JsonDocumentWrapper : IJsonDocumentOwner, System.IDisposable {
    public JsonDocumentWrapper() : this((IJsonDocumentListener) null) {}
        
    private JsonDocumentCore session = null;
    private IJsonDocumentListener listener = null;

    public JsonDocumentWrapper(IJsonDocumentListener listener) {
      this.listener = listener;
      try {
        // The wrapper passes itself in both constructor roles, so the core's events come back
        // through the On* methods below.
        this.session = new JsonDocumentCore(this, this);
        this.session.Gz("");
        this.session.GY("");
        this.session.GH(0);
        this.session.h(true);
        this.session.Id(0);
        this.session.D("");
        this.session.GM("");
        this.session.Hw(60);
        this.session.IX(0L);
        this.session.GB("");
        this.session.GP("");
        this.session.X("");
        this.session.R("");
      } catch (ProviderException) {
      }
    }
    
       
    public void Dispose()
    {
      // The null check together with nulling the field makes repeated Dispose calls harmless.
      if (this.session != null) {
        this.session.Dispose();
        this.session =null;
      }
    }       
     
    public int CountRows()  {
      int count = 0;
      count = this.session.q().Count;
      return count;
    }

    public string GetValue()  {
      string result = null;
      result = this.session.E();
      return result;
    }

    public string GetName()  {
      string result = null;
      result = this.session.i();
      return result;
    }

    public void SetValue(string value)  {
      try {
        this.session.R(value);
      } catch (ProviderException ex) {
        // Provider exceptions are rewrapped so callers see only ProviderWrapperException; getters
        // do not do this and let them propagate.
        throw new ProviderWrapperException(ex);
      }
    }
    
    public string GetText()  {
      string result = null;
      result = this.session.W();
      return result;
    }

    public void SetText(string text)  {
      try {
        this.session.M(text);
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }
    
    public virtual void OnBinaryData(byte[] data)  {
      // Every callback is dropped silently when no listener was supplied, as with the
      // parameterless constructor.
      if (listener != null) {
        listener.b(data);
      }
    }

    public virtual void OnCodeMessage(int code, string message)  {
      if (listener != null) {
        listener.b(code, message);
      }
    }

    public virtual void OnTransfer(string name, int code, string message)  {
      if (listener != null) {
        listener.h(name, code, message);
      }
    }

    public virtual void OnStatusChanged(int code, string message)  {
      if (listener != null) {
        listener.C(code, message);
      }
    }

    public virtual void OnStringMessage(string message)  {
      if (listener != null) {
        listener.C(message);
      }
    }

    public virtual void OnRecordUpdated(int code, string message)  {
      if (listener != null) {
        listener.f(code, message);
      }
    }

    public virtual void OnFieldChanged(string name, string value)  {
      if (listener != null) {
        listener.r(name, value);
      }
    }

    public virtual void OnNotice(string message)  {
      if (listener != null) {
        listener.f(message);
      }
    }

    public virtual void OnFlagsChanged(string name, bool[] flags)  {
      if (listener != null) {
        listener.i(name, flags);
      }
    }

    public virtual void OnRowAdded(string value1, string value2, string value3, string value4, string value5, bool flag)  {
      if (listener != null) {
        listener.h(value1, value2, value3, value4, value5, flag);
      }
    }

    public virtual void OnDeleted(string name)  {
      if (listener != null) {
        listener.r(name);
      }
    }

    public virtual void OnCompleted(string name, int code, string message)  {
      if (listener != null) {
        listener.D(name, code, message);
      }
    }
  }



  #pragma warning restore 109 
  internal class XmlDocumentWrapper : IXmlDocumentOwner, System.IDisposable {
    public XmlDocumentWrapper() : this((IXmlDocumentListener) null) {}
        
    private XmlDocumentCore channel = null;
    private IXmlDocumentListener listener = null;

    public XmlDocumentWrapper(IXmlDocumentListener listener) {
      this.listener = listener;
      try {
        channel = new XmlDocumentCore(this, this);
        channel.f(true);
        channel.L(true);
        channel.p(true);
        channel.Dh("");
      } catch (ProviderException) {
      }
    }
    
       
    public void Dispose()
    {
      if (channel != null) {
        channel.Dispose();
        channel =null;
      }
    }       
     
    public void SetEnabled(bool enabled)  {
      try {
        channel.f(enabled);
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }

    public int CountItems()  {
      int count = 0;
      count = channel.L().Count;
      return count;
    }

    public string GetItemKey(int index)  {
      string result = null;
      // The index is not range-checked here; the cast assumes every entry in L() is an ItemRecord.
      result = ((ItemRecord) channel.L()[index]).C();
      return result;
    }

    public string GetItemValue(int index)  {
      string result = null;
      result = ((ItemRecord) channel.L()[index]).V();
      return result;
    }

    public int CountMembers()  {
      int count = 0;
      count = channel.M().Count;
      return count;
    }

    public string GetMemberKey(int index)  {
      string result = null;
      result = ((MemberRecord) channel.M()[index]).V();
      return result;
    }

    public string GetMemberType(int index)  {
      string result = null;
      result = ((MemberRecord) channel.M()[index]).t();
      return result;
    }

    public string GetMemberLabel(int index)  {
      string result = null;
      result = ((MemberRecord) channel.M()[index]).y();
      return result;
    }

    public string GetMemberName(int index)  {
      string result = null;
      result = ((MemberRecord) channel.M()[index]).f();
      return result;
    }

    public int CountColumns()  {
      int count = 0;
      // Each Count and index accessor re-reads the collection, so the counts and values can differ
      // between calls if the channel changes in between.
      count = channel.U().Count;
      return count;
    }

    public string GetColumnName(int index)  {
      string result = null;
      result = ((ColumnRecord) channel.U()[index]).h();
      return result;
    }

    public string GetColumnType(int index)  {
      string result = null;
      result = ((ColumnRecord) channel.U()[index]).D();
      return result;
    }

    public string GetColumnSize(int index)  {
      string result = null;
      result = ((ColumnRecord) channel.U()[index]).s();
      return result;
    }

    public string GetColumnNullable(int index)  {
      string result = null;
      result = ((ColumnRecord) channel.U()[index]).p();
      return result;
    }

    public string GetCursorName()  {
      string result = null;
      result = channel.N();
      return result;
    }

    public string GetCursorPosition()  {
      string result = null;
      result = channel.Z();
      return result;
    }

    public string GetSchemaName()  {
      string result = null;
      result = channel.SV();
      return result;
    }

    public string GetCatalog()  {
      string result = null;
      result = channel.So();
      return result;
    }

    public void SetSql(string sql)  {
      try {
        channel.Dh(sql);
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }
    
    public string GetTableName()  {
      string result = null;
      result = channel.SS();
      return result;
    }

    public string GetSql()  {
      string result = null;
      result = channel.G();
      return result;
    }

    public string GetQualifier()  {
      string result = null;
      result = channel.Sa();
      return result;
    }

    public string Resolve(string name)  {
      try {
        return channel.W(name);
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }

    public void Execute(string command)  {
      try {
        channel.V(command);
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }

    public void Flush()  {
      try {
        channel.h();
      } catch (ProviderException ex) {
        throw new ProviderWrapperException(ex);
      }
    }
    
    public virtual void OnBytes(byte[] data)  {
      if (listener != null) {
        listener.Ye(data);
      }
    }

    public virtual void OnText(string text)  {
      if (listener != null) {
        listener.Yd(text);
      }
    }

    public virtual void OnRowChange(string value1, string value2, string value3, bool flag)  {
      if (listener != null) {
        listener.c(value1, value2, value3, flag);
      }
    }

    public virtual void OnMessage(string message)  {
      if (listener != null) {
        listener.Yl(message);
      }
    }

    public virtual void OnCodedMessage(int code, string message)  {
      if (listener != null) {
        listener.Fx(code, message);
      }
    }

    public virtual void OnArrayUpdate(string name, string[] values)  {
      if (listener != null) {
        listener.FI(name, values);
      }
    }

    public virtual void OnStarted(string name)  {
      if (listener != null) {
        listener.Yw(name);
      }
    }

    public virtual void OnStopped(string name)  {
      if (listener != null) {
        listener.Ya(name);
      }
    }

    public virtual void OnClosed(string name)  {
      if (listener != null) {
        listener.Yn(name);
      }
    }

    public virtual void OnPair(string name, string value)  {
      if (listener != null) {
        listener.Fz(name, value);
      }
    }

    public virtual void OnRowUpdated(string value1, string value2, string value3, bool flag)  {
      if (listener != null) {
        listener.e(value1, value2, value3, flag);
      }
    }

    public virtual void OnSourceChanged(string name, string value)  {
      if (listener != null) {
        listener.PK(name, value);
      }
    }
  }
}
