/*
 * Keeps a set of configured keys and aggregates the values under matching paths through a
 * ScopeStack. When ajy is set, Initialize loads the keys into pending, and WriteProperty removes
 * each key once its path is written. WriteStart opens a scope on a matching path, and WriteElement
 * records element names while a scope is open. WriteEnd passes the scope's result to aju.X on a
 * closing bracket. WriteElement, WriteStart and WriteEnd return at once while u holds an
 * exception, and store new exceptions in u instead of throwing.
 */
using System;

namespace Twitter.Connector
{
  internal class JsonStreamAggregates : JsonStreamIndexed
   {
    private bool forceTracking;
    private bool tracking;
    private ItemBag pending;
    private ScopeStack scope;
    private string lastElement;
    /// <summary>
    /// Set in WriteEnd and cleared by its finally block, so it is true only while base.WriteEnd(c)
    /// runs.
    /// </summary>
    internal bool IsKeyPending;
    public override void Initialize(ItemBag c)
     {
      base.Initialize(c);
      if (ajy)
       {
        // Each key from e.C() is added with an empty value.
        pending=new ItemBag(e.M());
        Cursor d=e.C();
        while (d.MoveNext())
         {
          pending.Add((string)d.GetCurrent(), "");
         }
        this.tracking=true;
       }
      else
       {
        this.tracking=false;
       }
     }
    public override void WriteElement(string c)
     {
      if (u!=null)
       {
        return;
       }
      base.WriteElement(c);
      try
       {
        if (!scope.w())
         {
          lastElement=c;
         }
       }
      catch (System.Exception d)
       {
        u=d;
       }
     }
    public override void WriteStart(string c)
     {
      if (u!=null)
       {
        return;
       }
      base.WriteStart(c);
      if (!aju.E() && !forceTracking)
       {
        return;
       }
      // At exactly the aju.G() path length, an akh start is skipped unless JsonStreamCore.B holds
      // for the top entry of U.
      if (akh && ajv.q()==aju.G().Length && !JsonStreamCore.B(U, U.q()-1))
       {
        return;
       }
      try
       {
        if (this.tracking)
         {
          if (akh || akg)
           {
            string d=akf.U(ajv);
            if (e.ContainsKey(d))
             {
              // Opens a scope when scope.w() holds or the active key does not start with d.
              // Nulling pending stops WriteProperty from removing keys.
              if (scope.w() || !scope.S().StartsWith(d))
               {
                scope.M(d);
                pending=null;
               }
             }
            else if (scope.w() && (akg || JsonStreamCore.B(U, U.q()-1)) && e.ContainsKey(d+"/"+JsonStreamCore.o))
             {
              d=d+"/"+JsonStreamCore.o;
              scope.M(d);
              pending=null;
             }
            if (IndexWritten)
             {
              // Path includes bracketed positions, so this lookup needs an exact match rather than
              // a prefix.
              string s=akf.U(Path);
              if (e.ContainsKey(s))
               {
                if (scope.w() || !scope.S().Equals(s))
                 {
                  scope.M(s);
                  pending=null;
                 }
               }
             }
           }
          if (!(scope.w()))
           {
            if (akh)
             {
              scope.N(U.H(U.q()-2));
             }
            else if (akg)
             {
              scope.Y(U.H(U.q()-2));
             }
           }
         }
       }
      catch (System.Exception w)
       {
        u=w;
       }
     }
    public override void WriteEnd(string c)
     {
      if (u!=null)
       {
        return;
       }
      try
       {
        if (!scope.w())
         {
          // Once scope.E() holds, aju.X receives the scope key, its configured name from e.q and
          // scope.X().
          if (c.Equals("]"))
           {
            scope.B();
            if (scope.E())
             {
              aju.X(scope.S(), (string)e.q(scope.S()), scope.X());
              scope.V();
              akc=false;
             }
           }
          else if (c.Equals("}"))
           {
            scope.K();
            if (scope.E())
             {
              aju.X(scope.S(), (string)e.q(scope.S()), scope.X());
              scope.V();
             }
           }
          else if (StringHelper.IsNullOrEmpty(c) || !(U.D()==0 || U.D()==1))
           {
            if (!scope.E())
             {
              scope.Y(c, lastElement);
              this.IsKeyPending=true;
             }
           }
         }
        base.WriteEnd(c);
       }
      catch (System.Exception d)
       {
        u=d;
       }
      finally
       {
        // Runs even after a failure, so no stale name or flag reaches the next call.
        lastElement=null;
        this.IsKeyPending=false;
       }
     }

    protected internal override void WriteProperty(string c)
     {
      // Serves properties written during base.WriteEnd. Path "a/b" and position 2 give "a/b[2]",
      // and base.WriteProperty is skipped.
      if (this.IsKeyPending && StringHelper.IsNullOrEmpty(c))
       {
        if (ClosingBracketSeen)
         {
          int d=U.q()-1;
          string s=akf.U(Path)+"["+U.G(d)+"]";
          if (e.ContainsKey(s))
           {
            aju.X(s, (string)e.q(s), this.b);
           }
         }
       }
      else
       {
        if (this.tracking && pending!=null && pending.Count()>0)
         {
          string w=akf.U(ajv);
          if (pending.ContainsKey(w))
           {
            pending.Remove(w);
           }
          if (IndexWritten)
           {
            string s=akf.U(Path);
            if (pending.ContainsKey(s))
             {
              pending.Remove(s);
             }
           }
          // Once every key has been seen, tracking ends and WriteStart stops matching keys.
          if (pending.Count()==0)
           {
            pending=null;
            this.tracking=false;
           }
         }
        base.WriteProperty(c);
       }
     }
   }
}
