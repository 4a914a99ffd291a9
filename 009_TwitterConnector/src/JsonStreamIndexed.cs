/*
 * Tracks the current stream position as a path in Path and uses it to look up configured keys,
 * writing matches through aju.X and optional counters. Initialize scans the keys once. WriteStart
 * pushes one segment per start, saving Path.q() in pathMarks, and non-empty WriteEnd tokens pop
 * it. UpdateCounts adds counter values according to EmitMode. Flush loops while aju.Y() holds,
 * filling a context from akd.Wn() and passing it to ake when set, or calling akd.Ws() otherwise.
 */
using System;

namespace Twitter.Connector
{
  internal class JsonStreamIndexed : JsonStreamBase
   {
    protected internal bool IndexWritten;
    protected internal bool ClosingBracketSeen;
    protected internal TextBuilder Path;
    private int[] pathMarks;
    private int markIndex;
    /// <summary>
    /// Counting happens only while this is true.
    /// </summary>
    protected internal bool ArrayPending;
    protected internal string KeySuffix;
    private int rootPathLength;
    private string countPrefix;
    /// <summary>
    /// 0 disables counters. 1 keeps one counter per aju.G() path. 2 uses counters[0] and
    /// counters[1] relative to rootPathLength.
    /// </summary>
    protected internal int EmitMode;
    private string separator;
    private int[] counters;
    private string[] counterNames;
    /// <summary>
    /// Maps an aju.G() path to its slot in counters and counterNames.
    /// </summary>
    private IndexTable<string, int> counterIndex;
    /// <summary>
    /// Stays below zero until the counter name is found in aju.X().
    /// </summary>
    private int keyColumn;

    public override void Initialize(ItemBag c)
     {
      base.Initialize(c);
      if (ajy)
       {
        Cursor d=base.e.C();
        while (d.MoveNext())
         {
          string f=(string)d.GetCurrent();
          // A flag stays set once any key qualifies. '[' at index 0 is ignored, so "a[0]" sets
          // IndexWritten but "[0]" does not.
          if (!ClosingBracketSeen && f.EndsWith("]"))
           {
            ClosingBracketSeen=true;
           }
          if (!IndexWritten && f.IndexOf('[')>0)
           {
            IndexWritten=true;
           }
         }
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
      try
       {
        // Below the aju.G() path, akh and akg starts push "[i]" when the entry two below the top
        // of U is "[". Otherwise they push an empty segment, so each start leaves one mark. Other
        // starts push "/" and c.
        if (Path.q()>aju.G().Length)
         {
          int d;
          if (akh || akg)
           {
            d=base.U.q()-2;
            if (base.U.H(d).Equals("["))
             {
              Push("[", StringHelper.Rf(base.U.G(d)), "]");
             }
            else
             {
              Push("");
             }
           }
          else 
           {
            Push("/", c);
           }
         }
        else if (akh && JsonStreamCore.T(base.U, base.U.q()-1))
         {
          int d=base.U.q()-2;
          if (base.U.H(d).Equals("["))
           {
            Push("[", StringHelper.Rf(base.U.G(d)), "]");
           }
          else
           {
            Push("");
           }
         }
        else
         {
          // In every other case Path restarts from the ajv path, discarding all marks.
          markIndex=-1;
          Path.M(0);
          Push(akf.U(ajv));
         }
        if (ArrayPending && akg)
         {
          CountElement();
         }
       }
      catch (System.Exception e)
       {
        u=e;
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
        base.WriteEnd(c);
        // Only non-empty tokens pop, so each start's mark is undone by its closing token.
        if (!StringHelper.IsNullOrEmpty(c))
         {
          Pop();
         }
        // An empty token back at the root path length ends an element, so counters update again.
        if (ArrayPending && aju.E() && StringHelper.IsNullOrEmpty(c) && ajv.q()==aju.G().Length)
         {
          UpdateCounts(false);
         }
       }
      catch (System.Exception d)
       {
        u=d;
       }
     }

    protected internal override void WriteProperty(string c)
     {
      // Looks up Path plus the top position, such as "a/b[1]". It does not return, so the Path
      // lookup below can also write the same value.
      if (ClosingBracketSeen && StringHelper.IsNullOrEmpty(c))
       {
        int d=base.U.q()-1;
        string s=akf.U(Path)+"["+base.U.G(d)+"]";
        if (base.e.ContainsKey(s))
         {
          aju.X(s, (string)base.e.q(s), this.b);
         }
       }
      // A configured Path key is written under its mapped name, and the method returns before the
      // generic write. bR runs when the key has a bracket and its length differs from ajv.
      if (IndexWritten)
       {
        string s=akf.U(Path);
        if (base.e.ContainsKey(s))
         {
          aju.X(s, (string)base.e.q(s), this.b);
          if (s.IndexOf("[")>0 && s.Length!=ajv.q())
           {
            base.bR(c, true);
           }
          return;
         }
       }
      if (r && aju.E())
       {
        if (T && R.Contains(aju.G()))
         {
          base.WriteProperty(c);
          return;
         }
        string s=akf.U(Path);
        // Unconfigured paths are written under their Path string. With ajy set, configured ones
        // are left to the lookups above.
        if (!(ajy && base.e.ContainsKey(s)))
         {
          aju.f(s, this.b);
         }
       }
      base.bR(c, true);
     }

    protected internal override void Flush()
     {
      while(aju.Y())
       {
        Y();
        ExecutionContext2 d=akd.Wn();
        d.Lu(true);
        d.Lm(aju.i());
        d.Ln(aju.X());
        // With EmitMode 2 and a count prefix, a context is skipped while keyColumn is unknown or
        // d.LL(keyColumn) is empty.
        if (EmitMode==2 && !StringHelper.IsNullOrEmpty(countPrefix) && (keyColumn<0 || StringHelper.IsNullOrEmpty(d.LL(keyColumn))))
         {
          continue;
         }
        if (ake==null)
         {
          akd.Ws();
         }
        else
         {
          ake.V(akd);
         }
       }
     }

    private void Push(string c)
     {
      this.markIndex++;
      // Each Push overload saves the prior Path.q() before appending, so Pop can pass it back to
      // Path.M.
      this.pathMarks[this.markIndex]=Path.q();
      Path.Ft(c);
     }

    private void Push(string c, string d)
     {
      this.markIndex++;
      this.pathMarks[this.markIndex]=Path.q();
      Path.Ft(c).Ft(d);
     }

    private void Push(string c, string d, string s)
     {
      this.markIndex++;
      this.pathMarks[this.markIndex]=Path.q();
      Path.Ft(c).Ft(d).Ft(s);
     }

    private void Pop()
     {
      // Pops after a reset are ignored.
      if (this.markIndex<0)
       {
        return;
       }
      Path.M(this.pathMarks[this.markIndex]);
      this.markIndex--;
     }

    private void CountElement()
     {
      UpdateCounts(false);
     }

    private void UpdateCounts(bool c)
     {
      if (!ArrayPending || EmitMode==0)
       {
        return;
       }
      // Counts apply only when the Path length equals the aju.G() length, or for R paths under T.
      if (Path.q()==aju.G().Length || (T && R.Contains(aju.G())))
       {
        if (EmitMode==2)
         {
          // Mode 2 uses the ajv path when Path is empty under T. Shorter paths are ignored, and
          // paths exactly rootPathLength long increment counters[0].
          string d=Path.q()==0 && T ? akf.U(ajv) : akf.U(Path);
          int s=d.Length;
          if (s<this.rootPathLength)
           {
            return;
           }
          if (s==this.rootPathLength)
           {
            counters[0]++;
           }
          else if (d.Length + (c ? 2 : 0) == aju.G().Length)
           {
            if (!StringHelper.IsNullOrEmpty(countPrefix))
             {
              string t=d.ToString()+"/"+countPrefix+KeySuffix;
              if (base.e.ContainsKey(t))
               {
                aju.X(t, (string)base.e.q(t), StringHelper.Rf(counters[0]));
               }
              else
               {
                aju.X(t, countPrefix+KeySuffix, StringHelper.Rf(counters[0]));
               }
             }
            counters[1]++;
            string w=d+"/"+KeySuffix;
            if (base.e.ContainsKey(w))
             {
              string y=(string)base.e.q(w);
              aju.X(w, y, StringHelper.Rf(counters[1]));
              // keyColumn is set once, from the name just used.
              if (keyColumn<0 && aju.X().ContainsKey(y))
               {
                keyColumn=(int)aju.X().q(y);
               }
             }
            else
             {
              aju.X(w, KeySuffix, StringHelper.Rf(counters[1]));
              if (keyColumn<0 && aju.X().ContainsKey(KeySuffix))
               {
                keyColumn=(int)aju.X().q(KeySuffix);
               }
             }
           }
          else if (aju.G().Equals(StringHelper2.Substring(d, 0, d.LastIndexOf("/"))+"/"+JsonStreamCore.o))
           {
            if (!StringHelper.IsNullOrEmpty(countPrefix))
             {
              string t=aju.G()+"/"+countPrefix+KeySuffix;
              if (base.e.ContainsKey(t))
               {
                aju.X(t, (string)base.e.q(t), StringHelper.Rf(counters[0]));
               }
              else
               {
                aju.X(t, countPrefix+KeySuffix, StringHelper.Rf(counters[0]));
               }
             }
            counters[1]++;
            string w=StringHelper2.Substring(d, 0, d.LastIndexOf("/"))+"/"+JsonStreamCore.o+"/"+KeySuffix;
            if (base.e.ContainsKey(w))
             {
              string y=(string)base.e.q(w);
              aju.X(w, y, StringHelper.Rf(counters[1]));
              if (keyColumn<0 && aju.X().ContainsKey(y))
               {
                keyColumn=(int)aju.X().q(y);
               }
             }
            else
             {
              aju.X(w, KeySuffix, StringHelper.Rf(counters[1]));
              if (keyColumn<0 && aju.X().ContainsKey(KeySuffix))
               {
                keyColumn=(int)aju.X().q(KeySuffix);
               }
             }
           }
         }
        else if (EmitMode==1)
         {
          int t;
          if (!counterIndex.ContainsKey(aju.G()))
           {
            t=counterIndex.B();
            if (t>=counters.Length)
             {
              GrowCounters();
             }
            counterIndex.V(aju.G(), t);
            counters[t]=0;
            // Under T, a name that clashes with an earlier slot is rebuilt with the extra true
            // argument.
            counterNames[t]=KeyFormatter.f(aju.G(), separator, T)+separator+KeySuffix;
            if (T)
             {
              for (int s=t-1; s>=0; s--)
               {
                if (counterNames[t].Equals(counterNames[s]))
                 {
                  counterNames[t]=KeyFormatter.f(aju.G(), separator, T, true)+separator+KeySuffix;
                  break;
                 }
               }
             }
           }
          else
           {
            t=counterIndex.M(aju.G());
           }
          counters[t]++;
          string w;
          // R paths under T are keyed by aju.G(), and others by Path. A configured name is used in
          // place of counterNames[t].
          if (T && R.Contains(aju.G()))
           {
            w=aju.G()+"/"+KeySuffix;
           }
          else
           {
            w=akf.U(Path)+"/"+KeySuffix;
           }
          if (base.e.ContainsKey(w))
           {
            aju.X(w, (string)base.e.q(w), StringHelper.Rf(counters[t]));
           }
          else
           {
            aju.X(w, counterNames[t], StringHelper.Rf(counters[t]));
           }
         }
       }
     }

    private void GrowCounters()
     {
      // Doubles capacity, so 4 slots become 8, and copies the counterIndex.B() slots in use.
      int c=counters.Length*2;
      int[] d=new int[c];
      string[] s=new string[c];
      int t=0;
      while (t<counterIndex.B())
       {
        d[t]=counters[t];
        s[t]=counterNames[t];
        t++;
       }
      counters=d;
      counterNames=s;
     }
   }
}
