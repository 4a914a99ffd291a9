/*
 * Flattens the stream into key and value pairs passed to aju.f, building each key in PathBuffer.
 * WriteStart adds path segments with PushPath, and non-empty WriteEnd tokens undo them with
 * PopPath, using the PathBuffer.q() values saved in marks. Depth limits which bracketed positions
 * are used. Nested content is gathered through Scope, with element text from Buffer, and emitted
 * when its closing bracket arrives.
 */
using System;

namespace Twitter.Connector
{
  internal class JsonStreamFlatten : JsonStreamBase
   {
    /// <summary>
    /// Negative means no limit. Zero makes HasDepth false. A positive N admits positions 0 to N-1.
    /// </summary>
    protected internal int Depth;
    protected internal bool Suppressed;
    protected internal ScopeStack Scope;
    protected internal TextBuilder Buffer;
    protected internal TextBuilder PathBuffer;
    private int[] marks;
    private int markIndex;
    public override IndexTable<string, string> BuildIndex()
     {
      IndexTable<string, string> d=aju.f();
      return d;
     }
    public override void Initialize(ItemBag c)
     {
      // Always throws, so this writer cannot take an element map.
      throw new ConnectorException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
     }
    public override void WriteElement(string c)
     {
      base.WriteElement(c);
      try
       {
        // Text is kept only while a scope is active. WriteEnd passes it to Scope.Y and resets
        // Buffer in its finally block.
        if (!Scope.w())
         {
          this.Buffer.Ft(c);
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
      if (!aju.E())
       {
        return;
       }
      if (T && akh && aju.E() && ajv.q()==aju.G().Length)
       {
        return;
       }
      try
       {
        // With Scope.w() true, a scope opens only for starts deeper than the aju.G() path. akg
        // starts also need Suppressed to be false.
        if (Scope.w())
         {
          if (akg && !this.Suppressed)
           {
            if (ajv.q()>aju.G().Length)
             {
              Scope.M(ajv.ToString());
             }
           }
          else if (akh)
           {
            if (ajv.q()>aju.G().Length)
             {
              Scope.M(ajv.ToString());
              if (this.HasDepth())
               {
                if (PathBuffer.q()>0)
                 {
                  // If PathBuffer is already non-empty, the segment is "/" plus the entry two
                  // below the top of U. Otherwise the ajv path seeds it.
                  PushPath("/" + U.H(U.q() - 2));
                 }
                else
                 {
                  PushPath(ajv.ToString());
                 }
               }
             }
           }
         }
        else
         {
          // With a scope active and a non-empty path, akh and akg starts add a position segment,
          // while other starts add "/" and c.
          if (PathBuffer.q()>0)
           {
            if (akh || akg)
             {
              int d=U.q()-2;
              // Steps down U past entries where JsonStreamCore.B holds, to reach the nearest
              // enclosing entry.
              while (JsonStreamCore.B(U, d))
               {
                d--;
               }
              if (WithinDepth(U.G(d)))
               {
                if (U.H(d).Equals("["))
                 {
                  PushPath("["+U.G(d)+"]");
                 }
                else
                 {
                  // An empty push still saves a mark, so every push stays paired with a PopPath.
                  PushPath("");
                 }
                if (Scope.a()<2)
                 {
                  if (akg && !this.Suppressed)
                   {
                    Scope.M(PathBuffer.ToString());
                   }
                  else if (akh && this.HasDepth())
                   {
                    Scope.M(PathBuffer.ToString());
                   }
                 }
               }
              else
               {
                // A position outside Depth drops the path and its marks, so later PopPath calls do
                // nothing until the next push.
                markIndex=-1;
                PathBuffer.M(0);
               }
             }
            else
             {
              PushPath("/"+c);
             }
           }
         }
        if (!Scope.w())
         {
          if (akh)
           {
            Scope.N(U.H(U.q()-2));
           }
          else if (akg)
           {
            Scope.Y(U.H(U.q()-2));
           }
         }
       }
      catch (System.Exception d)
       {
        u=d;
       }
     }
    public override void WriteEnd(string c)
     {
      try
       {
        bool d=StringHelper.IsNullOrEmpty(c);
        int s;
        if (!Scope.w())
         {
          if (c.Equals("]"))
           {
            Scope.B();
            if (Scope.E())
             {
              Emit(Scope.S(), Scope.X());
              Scope.V();
              akc=false;
             }
           }
          else if (c.Equals("}"))
           {
            Scope.K();
            if (Scope.E())
             {
              Emit(Scope.S(), Scope.X());
              Scope.V();
             }
           }
          else if (d || !(U.D()==0 || U.D()==1))
           {
            // Emits b when Scope.a() is below 2 and the path is non-empty. Path "x/y" with
            // position 3 gives "x/y[3]" for an empty token, and plain "x/y" otherwise.
            if (!(Scope.a()>=2 || PathBuffer.q()<=0))
             {
              if (d)
               {
                s=U.G(U.q()-1);
                if (WithinDepth(s))
                 {
                  Emit(PathBuffer.ToString()+"["+s+"]", this.b);
                 }
               }
              else
               {
                Emit(PathBuffer.ToString(), this.b);
               }
             }
            if (!Scope.E())
             {
              Scope.Y(c, Buffer.ToString());
             }
           }
         }
        else
         {
          // With no scope active, an empty token at the root path length emits b under ajv plus
          // the position.
          if (d && ajv.q()==aju.G().Length)
           {
            s=U.G(U.q()-1);
            if (WithinDepth(s))
             {
              Emit(ajv.ToString()+"["+s+"]", this.b);
             }
           }
         }
        if (!d)
         {
          PopPath();
         }
        base.WriteEnd(c);
       }
      catch (System.Exception t)
       {
        u=t;
       }
      finally
       {
        // Runs even on failure, so element text never outlives one WriteEnd.
        this.Buffer.M(0);
       }
     }

    protected internal override void WriteProperty(string c)
     {
      string d=akf.U(ajv);
      // When D is false and g equals the current ajv key, b is copied into P.
      if (!D && !StringHelper.IsNullOrEmpty(g) && g.Equals(d))
       {
        P=this.b;
       }
      if (aju.E() && Scope.w())
       {
        aju.f(ajv.ToString(), this.b);
       }
     }
    /// <summary>
    /// Virtual, so a subclass can send emitted pairs somewhere other than aju.f.
    /// </summary>
    protected internal virtual void Emit(string c, string d)
     {
      aju.f(c, d);
     }

    private bool HasDepth()
     {
      bool d=!(Depth==0);
      return d;
     }
    private bool WithinDepth(int c)
     {
      // Depth 2 admits positions 0 and 1 but rejects 2.
      bool d=Depth<0 || c<Depth;
      return d;
     }
    private void PushPath(string c)
     {
      markIndex++;
      marks[markIndex]=this.PathBuffer.q();
      this.PathBuffer.Ft(c);
     }
    private void PopPath()
     {
      // With no saved mark, as after the Depth reset, nothing is undone.
      if (markIndex<0)
       {
        return;
       }
      this.PathBuffer.M(marks[markIndex]);
      markIndex--;
     }
   }
}
