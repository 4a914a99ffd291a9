/*
 * Implements SQL-style scalar functions as classes that derive from FunctionBase and implement
 * IFunction. GetInfo returns a fixed markup descriptor of each function's signature. Evaluate
 * receives every argument as a string and returns the result as a string. Evaluate first checks
 * the argument count, then parses arguments in order, so the first bad argument decides the error
 * message. The date-part functions each keep a static table from lower-case part names and
 * abbreviations to small integer ids, filled once by a static constructor, and switch on the id
 * found for the lower-cased name. Dates are parsed and rendered through NumberFormatter, and two
 * functions delegate to a static formatter instance shared by all calls.
 */
using System;

namespace GoogleSheets
{

/// <summary>
/// Returns the cosine of one numeric argument taken in radians; arguments after the first are
/// ignored.
/// </summary>
internal class CosFunction : FunctionBase, IFunction // Cos(float) - done.
{
    public String GetInfo()
    {

        // The descriptor is built only from literal pieces, so every call yields identical text;
        // its title, input and output entries describe the signature to callers.
        String S = "<mirorel:info title='COS ( float_expression )' " +
                "desc='Returns the trigonometric cosine of the specified angle in radians in the specified expression.'>" +
                "<ns prefix=SqlMath        name=http://www.provider.example/formatters/string />" +
                "<input name='float_expression' desc='The float expression of the specified angle in radians.' required='true' />" +
                "<output desc='The trigonometric cosine of the angle.' xs:type='double'/>" +
                "</mirorel:info>";
        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // Only a missing argument is rejected here; Params itself must be non-null, since reading
        // Length on a null array throws before any check runs.
        if (Params.Length < 1)
            throw FunctionErrors.CreateException("COS", "You must set one parameter.");
        // NumericParser is handed a one-element array, and the value used below is read back from
        // element 0 afterwards.
        double[] OuT = new double[1];
        // When parsing fails, the function name and the raw argument text are passed to
        // ReportInvalidArgument.
        if (!NumericParser.TryParseDouble(Params[0], OuT))
            NumericParser.ReportInvalidArgument("COS", Params[0]);

        // System.Math.Cos() takes angle in radians
        String S = System.Math.Cos(OuT[0]) + "";
        // Concatenating the double with an empty string converts it with its default ToString,
        // which follows the current culture; an argument of 0 gives "1".
        return (S);
    }
}

/// <summary>
/// Returns the cotangent of one radian argument as the ratio cosine over sine; at pi/4 both terms
/// are about 0.7071, so the result is about 1.
/// </summary>
internal class CotFunction : FunctionBase, IFunction  // Cot(float) - Done
{
    public String GetInfo()
    {

        String S = "<mirorel:info title='COT ( float_expression )' " +
                "desc='Returns the trigonometric cotangent of the angle in radians specified by float_expression.'>" +
                "<ns prefix=SqlMath        name=http://www.provider.example/formatters/string />" +
                "<input name='float_expression' desc='The float expression of the angle in radians.' required='true' />" +
                "<output desc='Returns the trigonometric cotangent of the angle in radians.' xs:type='double'/>" +
                "</mirorel:info>";
        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // As in CosFunction, only a missing argument is rejected and any extra arguments are
        // ignored.
        if (Params.Length < 1)
            throw FunctionErrors.CreateException("COT", "You must set one parameter.");
        double[] OuT = new double[1];
        if (!NumericParser.TryParseDouble(Params[0], OuT))
            NumericParser.ReportInvalidArgument("COT", Params[0]);

        // System.Math.Sin() and System.Math.Cos take angles in radians
        String S = System.Math.Cos(OuT[0]) / System.Math.Sin(OuT[0]) + "";
        // Double division does not throw: at an angle of 0 the sine is 0, so the ratio becomes
        // positive infinity and is converted to text like any other value.
        return (S);
    }
}

/// <summary>
/// Produces the current date through NumberFormatter and accepts at most one argument, which is
/// used as the output format.
/// </summary>
internal class CurrentDateFunction : FunctionBase, IFunction // Current_date() - done.
{
    public String GetInfo()
    {

        String S = "<mirorel:info title='CURRENT_DATE()' " +
                "desc='Returns the current datetime value.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='outputformat' desc='The format specifier. Valid specifiers: " +
                "d (short date pattern), D (long date pattern), f (long date/short time pattern), " +
                "F (long date/time pattern), g (general short date/time pattern), " +
                "G (general short date/long time pattern), r or R (RFC1123 pattern), " +
                "s (sortable date/time pattern), t (short time pattern), T (long time pattern), " +
                "file (Windows file time), MM/dd/yy, etc.' />" +
                "<output desc='Returns the current system time stamp.' xs:type='datetime'/>" +
                "</mirorel:info>";
        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // More than one argument is rejected; zero or one argument is accepted.
        if (Params.Length > 1)
            throw FunctionErrors.CreateException("current_date", "You must set one parameter.");

        // With no argument the format falls back to "G"; otherwise the given text is passed
        // unchanged to Mv on the object that R returns.
        String OuT = NumberFormatter.R().Mv(Params != null && Params.Length > 0 ? Params[0] : "G");
        return (OuT);
    }
}

/// <summary>
/// Returns the current time stamp by delegating to a shared NowFormatter and accepts no arguments.
/// </summary>
internal class CurrentTimestampFunction : FunctionBase, IFunction // Current_timestamp() - done.
{
    /// <summary>
    /// Created once for the type and shared by every instance and call instead of being built per
    /// evaluation.
    /// </summary>
    private static NowFormatter nowFormatter = new NowFormatter();

    /// <summary>
    /// Declared virtual, unlike the other GetInfo methods here, so a subclass can replace the
    /// descriptor.
    /// </summary>
    public virtual String GetInfo()
    {
        String S = "<mirorel:info title='CURRENT_TIMESTAMP()' " +
                "desc='Returns the current time stamp of the database system as a datetime value. This value is equal to GETDATE and SYSDATETIME.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<output desc='Returns the current system time stamp as a datetime value.' xs:type='datetime'/>" +
                "</mirorel:info>";

        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // Any argument at all is rejected, and the message names the function through ErrorContext
        // instead of a literal.
        if (Params.Length > 0)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "No parameters are accepted.");

        // The formatter gets an empty first argument and an empty parameter array, so nothing from
        // the caller is forwarded to it.
        String OuT = nowFormatter.Evaluate("", new String[0]);
        return (OuT);
    }
}

/// <summary>
/// Adds a signed count of a named date part to a parsed date and returns the resulting value as
/// text, optionally through a caller-given format.
/// </summary>
internal class DateAddFunction : FunctionBase, IFunction // DateAdd() - done.
{
    /// <summary>
    /// Maps lower-case part names and abbreviations to ids 0 to 12, with several keys sharing one
    /// id so that "year", "yy" and "yyyy" behave alike; the ids must match the case labels in
    /// Evaluate.
    /// </summary>
    private static ObjectMap datePartIds;

    /// <summary>
    /// Runs once before the type is first used, so the table is complete before any Evaluate call;
    /// keys are stored in lower case because Evaluate lower-cases the part name before lookup.
    /// </summary>
    static DateAddFunction()
    {
        datePartIds = new ObjectMap();
        datePartIds.p("year",         0);
        datePartIds.p("yy",           0);
        datePartIds.p("yyyy",         0);
        datePartIds.p("quarter",      1);
        datePartIds.p("qq",           1);
        datePartIds.p("q",            1);
        datePartIds.p("month",        2);
        datePartIds.p("mm",           2);
        datePartIds.p("m",            2);
        datePartIds.p("dayofyear",    3);
        datePartIds.p("dy",           3);
        datePartIds.p("y",            3);
        datePartIds.p("day",          4);
        datePartIds.p("dd",           4);
        datePartIds.p("d",            4);
        datePartIds.p("week",         5);
        datePartIds.p("wk",           5);
        datePartIds.p("ww",           5);
        datePartIds.p("weekday",      6);
        datePartIds.p("dw",           6);
        datePartIds.p("hour",         7);
        datePartIds.p("hh",           7);
        datePartIds.p("minute",       8);
        datePartIds.p("mi",           8);
        datePartIds.p("n",            8);
        datePartIds.p("second",       9);
        datePartIds.p("ss",           9);
        datePartIds.p("s",            9);
        datePartIds.p("millisecond",  10);
        datePartIds.p("ms",           10);
        datePartIds.p("microsecond",  11);
        datePartIds.p("mcs",          11);
        datePartIds.p("nanosecond",   12);
        datePartIds.p("ns",           12);        
    }

    /// <summary>
    /// The descriptor marks datepart and number as required, while date and dateformat carry no
    /// required flag.
    /// </summary>
    public String GetInfo()
    {
        String S = "<mirorel:info title='DATEADD (datepart , integer_number , date [, dateformat])' " +
                "desc='Returns the datetime value that results from adding the specified number (a signed integer) to the specified date part of the date.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='datepart' desc='The part of the date to add the specified number to. The valid values and abbreviations are year (yy, yyyy), quarter (qq, q), month (mm, m), dayofyear (dy, y), day (dd, d), week (wk, ww), weekday (dw), hour (hh), minute (mi, n), second (ss, s), and millisecond (ms).' " +
                "req=true/>" +
                "<input name='number' desc='The number to be added.' req=true/>" +
                "<input name='date' desc='The expression of the datetime data type.' />" +
                "<input name='dateformat' desc='The optional output date format.' />" +
                "<output desc='The new date.' xs:type='date'/>" +
                "</mirorel:info>";

        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // Three or four arguments are accepted, in this order: part name, count, date and an
        // optional output format.
        if (Params.Length < 3)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set one parameter.");

        if (Params.Length > 4)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set one parameter.");

        int D = 0;
        // The count is parsed before the date, so when both are invalid the count error is
        // reported; every Int32.Parse failure, including null text and values beyond the Int32
        // range, becomes the same message quoting the raw text.
        try { D = Int32.Parse(Params[1]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must provide an integer. Provided [{0}].", Params[1]); }

        NumberFormatter z;
        // Any exception from NumberFormatter.d while reading the date is replaced by a message
        // quoting the raw date text.
        try { z = NumberFormatter.d(Params[2]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The value is not a valid datetime. Provided [{0}].", Params[2]); }
        
        // Null means no format was given, which selects ToString instead of Mv at the end.
        String dfmt = null;
        if (Params.Length > 3)
            dfmt = Params[3];

        // A null part name becomes "", which is not a key and so reaches the default branch;
        // lower-casing makes "YY" and "yy" equivalent.
        String Ls = Params[0] == null ? "" : Params[0].ToLower();
        // Stays -1 when the lookup misses, and -1 has no case label, so the default branch handles
        // it.
        int LW = -1;

        if (datePartIds.ContainsKey(Ls))
            LW = (int)datePartIds.O(Ls);
        // Each id selects a call and a scaling: quarter multiplies the count by 3 and week by 7
        // before calling the same methods as month and day, so "qq" with 2 calls B(6) and "wk"
        // with -1 calls u(-7). Dayofyear, day and weekday all call u(D) unscaled and therefore
        // give identical results.
        switch (LW)
        {
            case  0:
                    z.Ms(D);
                    break;
            case  1:
                    z.B(3 * D);
                    break;
            case  2:
                    z.B(D);
                    break;
            case  3:
                    z.u(D);
                    break;
            case  4:
                    z.u(D);
                    break;
            case  5:
                    z.u(7 * D);
                    break;
            case  6:
                    z.u(D);
                    break;
            case  7:
                    z.n(D);
                    break;
            case  8:
                    z.E(D);
                    break;
            case  9:
                    z.Md(D);
                    break;
            case  10:
                    z.p(D);
                    break;
            case  11:
                    throw FunctionErrors.CreateException("dateadd", "Microsecond is not yet supported."); 
            case  12:
                    throw FunctionErrors.CreateException("dateadd", "Nanosecond is not yet supported.");      
            // Names missing from the table end here, and the lower-cased text is quoted in the
            // message.
            default:
                    throw FunctionErrors.CreateException("dateadd", "Invalid date part string [{0}].", Ls);
        }

        // The return values of the calls above are not kept, so the output is read from z itself:
        // ToString when no format was given, Mv with the format otherwise.
        String OuT;
        if (dfmt == null)
            OuT = z.ToString();
        else
            OuT = z.Mv(dfmt);
        return (OuT);
    }
}

/// <summary>
/// Computes a signed difference between two parsed dates in a named unit; only day, hour, minute,
/// second and millisecond yield a value, and every other recognised part throws.
/// </summary>
internal class DateDiffFunction : FunctionBase, IFunction // DateDiff() - done.
{
    /// <summary>
    /// Same name-to-id table as in DateAddFunction but built separately, so a change to one copy
    /// must be repeated in the other for the ids to stay aligned.
    /// </summary>
    private static ObjectMap datePartIds;

    static DateDiffFunction()
    {
        datePartIds = new ObjectMap();
        datePartIds.p("year",         0);
        datePartIds.p("yy",           0);
        datePartIds.p("yyyy",         0);
        datePartIds.p("quarter",      1);
        datePartIds.p("qq",           1);
        datePartIds.p("q",            1);
        datePartIds.p("month",        2);
        datePartIds.p("mm",           2);
        datePartIds.p("m",            2);
        datePartIds.p("dayofyear",    3);
        datePartIds.p("dy",           3);
        datePartIds.p("y",            3);
        datePartIds.p("day",          4);
        datePartIds.p("dd",           4);
        datePartIds.p("d",            4);
        datePartIds.p("week",         5);
        datePartIds.p("wk",           5);
        datePartIds.p("ww",           5);
        datePartIds.p("weekday",      6);
        datePartIds.p("dw",           6);
        datePartIds.p("hour",         7);
        datePartIds.p("hh",           7);
        datePartIds.p("minute",       8);
        datePartIds.p("mi",           8);
        datePartIds.p("n",            8);
        datePartIds.p("second",       9);
        datePartIds.p("ss",           9);
        datePartIds.p("s",            9);
        datePartIds.p("millisecond",  10);
        datePartIds.p("ms",           10);
        datePartIds.p("microsecond",  11);
        datePartIds.p("mcs",          11);
        datePartIds.p("nanosecond",   12);
        datePartIds.p("ns",           12);        
    }

    /// <summary>
    /// The descriptor lists the same five units that Evaluate computes.
    /// </summary>
    public String GetInfo()
    {
        String S = "<mirorel:info title='DATEDIFF ( datepart , startdate , enddate )' " +
                "desc='Returns the difference (a signed integer) of the specified time interval between the specified start date and end date.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='datepart' desc='The part of the date that is the time interval of the difference between the start date and end date. The valid values and abbreviations are day (dd, d), hour (hh), minute (mi, n), second (ss, s), and millisecond (ms).' req=true/>" +
                "<input name='startdate' desc='The datetime expression of the start date.' req=true/>" +
                "<input name='enddate' desc='The datetime expression of the end date.' req=true/>" +
                "<output desc='The difference (integer).' xs:type='int'/>" +
                "</mirorel:info>";

        return S; 
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly three arguments are required, in this order: part name, start date, end date.
        if (Params.Length != 3)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set three parameters.");

        NumberFormatter z1;
        // Start and end are parsed in argument order, so an invalid start is reported before an
        // invalid end.
        try { z1 = NumberFormatter.d(Params[1]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The value is not a valid datetime. Provided [{0}].", Params[1]); }
        
        NumberFormatter z2;
        try { z2 = NumberFormatter.d(Params[2]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The value is not a valid datetime. Provided [{0}].", Params[2]); }

        // Null becomes "" and reaches the default branch; matching uses the lower-cased text.
        String Ls = Params[0] == null ? "" : Params[0].ToLower();
        int LW = -1;

        if (datePartIds.ContainsKey(Ls))
            LW = (int)datePartIds.O(Ls);
        String OuT;
        // Each supported id passes a selector from 0 to 4 to z2.p together with z1: day 0, hour 1,
        // minute 2, second 3, millisecond 4. The end date is the receiver and the start date the
        // argument, and the result is turned into text by concatenation.
        switch (LW)
        {
            case  0:
                    throw FunctionErrors.CreateException("datediff", "Year is not yet supported."); 
            case  1:
                    throw FunctionErrors.CreateException("datediff", "Quarter is not yet supported."); 
            case  2:
                    throw FunctionErrors.CreateException("datediff", "Month is not yet supported."); 
            case  3:
                    throw FunctionErrors.CreateException("datediff", "Dayofyear is not yet supported."); 
            case  4:
                    OuT = "" + (z2.p(z1, 0));
                    break;
            case  5:
                    throw FunctionErrors.CreateException("datediff", "Week is not yet supported."); 
            case  6:
                    throw FunctionErrors.CreateException("datediff", "Weekday is not yet supported."); 
            case  7:
                    OuT = "" + (z2.p(z1, 1));
                    break;
            case  8:
                    OuT = "" + (z2.p(z1, 2));
                    break;
            case  9:
                    OuT = "" + (z2.p(z1, 3));
                    break;
            case  10:
                    OuT = "" + (z2.p(z1, 4));
                    break;
            case  11:
                    throw FunctionErrors.CreateException("datediff", "Microsecond is not yet supported."); 
            case  12:
                    throw FunctionErrors.CreateException("datediff", "Nanosecond is not yet supported.");      
            // Names that are not in the table throw, quoting the lower-cased text.
            default:
                    throw FunctionErrors.CreateException("DataException", "Invalid date part string [{0}].", Ls);
        }
        return OuT;
    }
}

/// <summary>
/// Builds a date from three integer arguments in year, month, day order and returns the text that g
/// produces for it.
/// </summary>
internal class DateFromPartsFunction : FunctionBase, IFunction // DateFromParts() - done
{
    public String GetInfo()
    {
        String S = "<mirorel:info title='DATEFROMPARTS(integer_year, integer_month, integer_day)' " +
                "desc='Returns the datetime value for the specified year, month, and day.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='year' desc='The integer expression specifying the year.' req='true'/>" +
                "<input name='month' desc='The integer expression specifying the month.' req='true'/>" +
                "<input name='day' desc='The integer expression specifying the day.' req='true'/>" +
                "<output desc='The datetime expression for the specified year, month, and day.' xs:type='datetime'/>" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly three arguments are required.
        if (Params.Length != 3)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set three parameters.");

        int I, J, K;
        // The parts are parsed one after another, so the first invalid one decides the message;
        // text beyond the Int32 range also fails here with that part's message.
        try { I = Int32.Parse(Params[0]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Year is not a valid value."); }

        try { J = Int32.Parse(Params[1]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Month is not a valid value."); }

        try { K = Int32.Parse(Params[2]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Day is not a valid value."); }

        // No range check on the numbers is made in this class; anything the NumberFormatter
        // constructor throws is not caught here and reaches the caller.
        String S = (new NumberFormatter(I, J, K)).g();
        return (S);
    }
}

/// <summary>
/// Returns one named part of a parsed date, as text for month and weekday and as a number for most
/// other parts.
/// </summary>
internal class DateNameFunction : FunctionBase, IFunction // DateName() - done.
{
    /// <summary>
    /// Same table as in DateAddFunction plus id 13 for "tzoffset" and "tz".
    /// </summary>
    private static ObjectMap datePartIds;

    static DateNameFunction()
    {
        datePartIds = new ObjectMap();
        datePartIds.p("year",         0);
        datePartIds.p("yy",           0);
        datePartIds.p("yyyy",         0);
        datePartIds.p("quarter",      1);
        datePartIds.p("qq",           1);
        datePartIds.p("q",            1);
        datePartIds.p("month",        2);
        datePartIds.p("mm",           2);
        datePartIds.p("m",            2);
        datePartIds.p("dayofyear",    3);
        datePartIds.p("dy",           3);
        datePartIds.p("y",            3);
        datePartIds.p("day",          4);
        datePartIds.p("dd",           4);
        datePartIds.p("d",            4);
        datePartIds.p("week",         5);
        datePartIds.p("wk",           5);
        datePartIds.p("ww",           5);
        datePartIds.p("weekday",      6);
        datePartIds.p("dw",           6);
        datePartIds.p("hour",         7);
        datePartIds.p("hh",           7);
        datePartIds.p("minute",       8);
        datePartIds.p("mi",           8);
        datePartIds.p("n",            8);
        datePartIds.p("second",       9);
        datePartIds.p("ss",           9);
        datePartIds.p("s",            9);
        datePartIds.p("millisecond",  10);
        datePartIds.p("ms",           10);
        datePartIds.p("microsecond",  11);
        datePartIds.p("mcs",          11);
        datePartIds.p("nanosecond",   12);
        datePartIds.p("ns",           12);        
        datePartIds.p("tzoffset",      13);
        datePartIds.p("tz",           13);        
    }

    public String GetInfo()
    {
        String S = "<mirorel:info title='DATENAME(datepart , date)' " +
                "desc='Returns the character string that represents the specified date part of the specified date.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='datepart' desc='The part of the date to return. The valid values and abbreviations are year (yy, yyyy), quarter (qq, q), month (mm, m), dayofyear (dy, y), day (dd, d), week (wk, ww), weekday (dw), hour (hh), minute (mi, n), second (ss, s), millisecond (ms), microsecond (mcs), nanosecond (ns), and TZoffset (tz).' req='true'/>" +
                "<input name='date' desc='The datetime expression.' req='true'/>" +
                "<output desc='The string that represents the specified date part of the specified date.' />" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly two arguments are required: the part name, then the date.
        if (Params.Length != 2)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Two parameters are required.");

        // Null or empty part names are rejected before the date is parsed, so the lower-casing
        // below never sees null.
        if (Params[0] == null ||
            Params[0].Length <= 0)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The date part cannot be null.");
			
		String DStr = Params[1];
        NumberFormatter Z;
        try
        {
            // Any parse exception is replaced by a fixed message that does not quote the input.
            Z = NumberFormatter.d(DStr);
        }
        catch (Exception OO)
        {
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Invalid date-time string.");
        }

        // Stays -1 when the lower-cased name is not a key, which sends it to the default branch.
        int Ls = -1;

        if (datePartIds.ContainsKey(Params[0].ToLower()))
            Ls = (int)datePartIds.O(Params[0].ToLower());

        String OuT;
        switch (Ls) {
        case 0: 
        	OuT = "" + Z.j();
        	break;
        case 1: 
        	// Groups the value from O() in threes: 1 to 3 give 1, 4 to 6 give 2, and so on; for 8,
        	// (8 - 1) / 3 is 2 in integer division, plus 1 gives 3.
        	OuT = "" + ((Z.O() - 1) / 3 + 1);
        	break;
        case 2: 
        	// The pattern "MMMM" goes to Mv, so this case returns text, whereas DatePartFunction
        	// returns the raw number from O().
        	OuT = Z.Mv("MMMM");
        	break;
        case 3: 
        	OuT = "" + Z.fY();
            break;
        case 4: 
        	OuT = "" + Z.p();
        	break;
        case 5: 
        	// A new GregorianCalendar is used with the FirstDay rule and Sunday as the first
        	// weekday. Week 1 runs from the first day of the year up to the first Sunday, so when
        	// a year starts on a Saturday, the following Sunday is already week 2.
        	OuT = "" + (new System.Globalization.GregorianCalendar()).GetWeekOfYear(Z.fi(), System.Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday);
        	break;
        case 6: 
        	// The pattern "dddd" goes to Mv, so weekday is text here, while DatePartFunction
        	// computes a number for it.
        	OuT = Z.Mv("dddd");
            break;
        case 7: 
        	OuT = "" + Z.fS();
        	break;
        case 8: 
        	OuT = "" + Z.fX();
        	break;
        case 9: 
        	OuT = "" + Z.fK();
        	break;
        case 10: 
        	OuT = "" + Z.fE();
        	break;
        case 11: 
        	OuT = Z.Mv("");
        	break;
        case 12: 
        	OuT = Z.Mv("");
        	break;
        case 13: 
        	throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "TZoffset is not yet supported."); 
        // Unknown names raise ParameterMissingException, not an exception from
        // FunctionErrors.CreateException like the other errors here.
        default:
            throw new ParameterMissingException(FunctionErrors.B("Invalid date-part string."));
        }
        return OuT;
    }
}

/// <summary>
/// Returns one named part of a parsed date as a number, with an optional datefirst argument that
/// changes how week and weekday are counted.
/// </summary>
internal class DatePartFunction : FunctionBase, IFunction // DatePart() - done.
{
    /// <summary>
    /// Same table as in DateNameFunction plus id 14 for "iso_week", "isowk" and "isoww".
    /// </summary>
    private static ObjectMap datePartIds;

    static DatePartFunction()
    {
        datePartIds = new ObjectMap();
        datePartIds.p("year",         0);
        datePartIds.p("yy",           0);
        datePartIds.p("yyyy",         0);
        datePartIds.p("quarter",      1);
        datePartIds.p("qq",           1);
        datePartIds.p("q",            1);
        datePartIds.p("month",        2);
        datePartIds.p("mm",           2);
        datePartIds.p("m",            2);
        datePartIds.p("dayofyear",    3);
        datePartIds.p("dy",           3);
        datePartIds.p("y",            3);
        datePartIds.p("day",          4);
        datePartIds.p("dd",           4);
        datePartIds.p("d",            4);
        datePartIds.p("week",         5);
        datePartIds.p("wk",           5);
        datePartIds.p("ww",           5);
        datePartIds.p("weekday",      6);
        datePartIds.p("dw",           6);
        datePartIds.p("hour",         7);
        datePartIds.p("hh",           7);
        datePartIds.p("minute",       8);
        datePartIds.p("mi",           8);
        datePartIds.p("n",            8);
        datePartIds.p("second",       9);
        datePartIds.p("ss",           9);
        datePartIds.p("s",            9);
        datePartIds.p("millisecond",  10);
        datePartIds.p("ms",           10);
        datePartIds.p("microsecond",  11);
        datePartIds.p("mcs",          11);
        datePartIds.p("nanosecond",   12);
        datePartIds.p("ns",           12);        
        datePartIds.p("tzoffset",      13);
        datePartIds.p("tz",           13);        
        datePartIds.p("iso_week",      14);
        datePartIds.p("isowk",        14);        
        datePartIds.p("isoww",        14);        
    }

    public String GetInfo()
    {
        String S = "<mirorel:info title='DATEPART(datepart, date [,datefirst])' " +
                "desc='Returns a character string that represents the specified date part of the specified date.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='datepart' desc='The part of the date to return. The valid values and abbreviations are year (yy, yyyy), quarter (qq, q), month (mm, m), dayofyear (dy, y), day (dd, d), week (wk, ww), weekday (dw), hour (hh), minute (mi, n), second (ss, s), millisecond (ms), microsecond (mcs), nanosecond (ns), TZoffset (tz), and ISO_WEEK (isowk,isoww).' req=true/>" +
                "<input name='date' desc='The datetime string.' req=true/>" +
                "<input name='datefirst' desc='The optional datetime string.' />" +
                "<output desc='The string that represents the specified date part of the specified date.'/>" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Two or three arguments are accepted: part name, date, and an optional datefirst.
        if (Params.Length < 2)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set at least two parameters.");

        if (Params.Length > 3)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You can set at most three parameters.");

        // Null or empty part names are rejected first, before the date or datefirst are examined.
        if (Params[0] == null ||
            Params[0].Length <= 0)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The date part cannot be null.");

        String DStr = Params[1];
        // Empty unless a third argument is given, which leaves datefirst at its default below.
        String DFst = "";
        // Lower-cased once here; Params[0] is known to be non-null and non-empty at this point.
        String DPrt = Params[0].ToLower();
        if (Params.Length > 2)
            DFst = Params[2];

        NumberFormatter Dt;
        try
        {
            // The date is parsed before datefirst is checked, so a bad date is reported ahead of a
            // bad datefirst.
            Dt = NumberFormatter.d(DStr);
        }
        catch (Exception OO)
        {
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Invalid date-time string.");
        }

        // 7 is kept when datefirst is absent, empty or null.
        int Df = 7;
        Boolean EE = false;
        // Parse failures and values outside 1 to 7 both leave EE false and share one message;
        // datefirst is validated even for parts that never use it.
        try
        {
            if (DFst != null &&
                DFst.Length > 0)
                Df = Int32.Parse(DFst);

            if (Df >= 1 &&
                Df <= 7)
                EE = true;
        }
        catch (Exception OO)
        {
            EE = false;
        }
        if (!EE)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "The datefirst parameter must be an integer from 1 to 7.");

        // Converts datefirst to a Sunday-first index from 1 to 7: 7 % 7 + 1 gives 1 (Sunday,
        // DayOfWeek 0 after subtracting 1), 1 gives 2 (Monday), and 6 gives 7 (Saturday).
        Df = (Df % 7) + 1;

        int Ls = -1;

        // The part is looked up only after the date and datefirst pass, so an unknown part is
        // reported last.
        if (datePartIds.ContainsKey(DPrt))
            Ls = (int)datePartIds.O(DPrt);

        int Wd;
        String OuT;        
        switch (Ls) {
        case 0: 
        	OuT = "" + Dt.j();
        	break;
        case 1: 
        	OuT = "" + ((Dt.O() - 1) / 3 + 1);
        	break;
        case 2: 
        	// The month is the number from O(), not the name that DateNameFunction returns.
        	OuT = "" + Dt.O();
        	break;
        case 3: 
        	OuT = "" + Dt.fY();
            break;
        case 4: 
        	OuT = "" + Dt.p();
        	break;
        case 5: 
        	// Uses the current culture's calendar, not the fixed GregorianCalendar of
        	// DateNameFunction, with the FirstDay rule and weeks starting on DayOfWeek (Df - 1);
        	// datefirst 1 therefore starts weeks on Monday and the default 7 starts them on
        	// Sunday.
        	OuT = "" + System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(Dt.fi(), System.Globalization.CalendarWeekRule.FirstDay, (DayOfWeek) (Df - 1));
        	break;
        case 6: 
        	// Counts days from the configured first day, adding 7 more when Wd lies before Df;
        	// with Df 2 (datefirst 1), Wd 4 gives 4 - 2 + 1 = 3 and Wd 1 gives 1 - 2 + 8 = 7,
        	// keeping results within 1 to 7 for Wd within 1 to 7.
        	Wd = Dt.W() + 1;
        	if (Wd >= Df)
        	    OuT = "" + (Wd - Df + 1);
        	else
        	    OuT = "" + (Wd - Df + 8);
            break;
        case 7: 
        	OuT = "" + Dt.fS();
        	break;
        case 8: 
        	OuT = "" + Dt.fX();
        	break;
        case 9: 
        	OuT = "" + Dt.fK();
        	break;
        case 10: 
        	OuT = "" + Dt.fE();
        	break;
        case 11: 
        	OuT = Dt.Mv("");
        	break;
        case 12: 
        	OuT = Dt.Mv("");
        	break;
        case 13: 
        	throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "TZoffset is not yet supported."); 
        case 14: 
        	// ISO weeks start on Monday and belong to the year of their Thursday, whatever datefirst says.
        	DateTime Th = Dt.fi().AddDays(3 - ((int)Dt.fi().DayOfWeek + 6) % 7);
        	// (DayOfWeek + 6) % 7 turns Sunday-first numbering into Monday-first 0 to 6, so Th is
        	// the Thursday of that Monday-started week; for a Sunday, 3 - 6 = -3 steps back to the
        	// previous Thursday, and if that Thursday is day 363 of its year, (363 - 1) / 7 + 1
        	// gives week 52.
        	OuT = "" + ((Th.DayOfYear - 1) / 7 + 1);
        	break;
        default:
            // Unknown names raise ParameterMissingException rather than an exception from
            // FunctionErrors.CreateException.
            throw new ParameterMissingException(FunctionErrors.B("Invalid date-part string."));
        }
        return OuT;
    }
}

/// <summary>
/// Builds date-time text from eight integer arguments, rendering the fraction to a requested number
/// of digits.
/// </summary>
internal class DateTime2FromPartsFunction : FunctionBase, IFunction // DateTime2FromParts() - Done
{
    public String GetInfo()
    {
        String S = "<mirorel:info title='DATETIME2FROMPARTS(integer_year, integer_month, integer_day, integer_hour, integer_minute, integer_seconds, integer_fractions, integer_precision)' " +
                "desc='Returns the datetime value for the specified year, month, and day.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='year' desc='The integer expression specifying the year.' req=true/>" +
                "<input name='month' desc='The integer expression specifying the month.' req=true/>" +
                "<input name='day' desc='The integer expression specifying the day.' req=true/>" +
                "<input name='hour' desc='The integer expression specifying the hour.' req=true/>" +
                "<input name='minute' desc='The integer expression specifying the minute.' req=true/>" +
                "<input name='seconds' desc='The integer expression specifying the seconds.' req=true/>" +
                "<input name='fractions' desc='The integer expression specifying the fractions of the second.' req=true/>" +
                "<input name='precision' desc='The integer expression specifying the precision of the fraction.' req=true/>" +
                "<output desc='The datetime value for the specified date and time and with the specified precision.' xs:type='datetime'/>" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly eight arguments are required, all parsed as Int32 in order so the first invalid
        // one determines the message.
        if (Params.Length != 8)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Eight parameters are required.");

        int I, J, K, B, M, S, F, P;
        try { I = Int32.Parse(Params[0]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Year is not a valid value."); }

        try { J = Int32.Parse(Params[1]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Month is not a valid value."); }

        try { K = Int32.Parse(Params[2]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Day is not a valid value."); }

        try { B = Int32.Parse(Params[3]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Hour is not a valid value."); }

        try { M = Int32.Parse(Params[4]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Minutes is not a valid value."); }

        try { S = Int32.Parse(Params[5]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Seconds is not a valid value."); }

        try { F = Int32.Parse(Params[6]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Fraction is not valid."); }

        try { P = Int32.Parse(Params[7]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Precision parameter is not valid."); }

        // Only the first six parts go to NumberFormatter; the fraction and precision are applied
        // afterwards as text.
        NumberFormatter LMN = new NumberFormatter(I, J, K, B, M, S);
        String OuT = LMN.Mv("yyyy-MM-dd HH:mm:ss");
        
        // When the precision exceeds the digit count, zeros are added on the left, so fraction 5
        // at precision 3 becomes "005"; a precision of 0 or below drops the fraction, and
        // otherwise the text is passed through StringHelper.Substring with 0 and P.
        String fs = "" + F;
        if (P > fs.Length)
        {
            int i = P - fs.Length;
            while (i-- > 0)
                fs = "0" + fs;
        }
        else
        {
            if (P <= 0)
                fs = "";
            else
                fs = StringHelper.Substring(fs, 0, P);
        }
        // The dot is appended only with a non-empty fraction, so precision 0 adds nothing, while
        // fraction 5 at precision 3 appends ".005".
        if (fs.Length > 0)
		    OuT += "." + fs;
        return OuT;
    }
}

/// <summary>
/// Builds date-time text from seven integer arguments, with milliseconds last.
/// </summary>
internal class DateTimeFromPartsFunction : FunctionBase, IFunction // DateTimeFromParts() - done
{
    public String GetInfo()
    {
        String S = "<mirorel:info title='DATETIMEFROMPARTS(integer_year, integer_month, integer_day, integer_hour, integer_minute, integer_seconds, integer_milliseconds)' " +
                "desc='Returns the datetime value for the specified year, month, and day.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='year' desc='The integer expression specifying the year.' req=true/>" +
                "<input name='month' desc='The integer expression specifying the month.' req=true/>" +
                "<input name='day' desc='The integer expression specifying the day.' req=true/>" +
                "<input name='hour' desc='The integer expression specifying the hour.' req=true/>" +
                "<input name='minute' desc='The integer expression specifying the minute.' req=true/>" +
                "<input name='seconds' desc='The integer expression specifying the seconds.' req=true/>" +
                "<input name='milliseconds' desc='The integer expression specifying the milliseconds.' req=true/>" +
                "<output desc='The datetime value for the specified date and time.' xs:type='datetime'/>" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly seven arguments are required, parsed in order so the first invalid one
        // determines the message.
        if (Params.Length != 7)
            throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set seven parameters.");

        int I, J, K, B, M, S, F;
        try { I = Int32.Parse(Params[0]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Year is not a valid value."); }

        try { J = Int32.Parse(Params[1]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Month is not a valid value."); }

        try { K = Int32.Parse(Params[2]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Day is not a valid value."); }

        try { B = Int32.Parse(Params[3]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Hour is not a valid value."); }

        try { M = Int32.Parse(Params[4]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Minutes is not a valid value."); }

        try { S = Int32.Parse(Params[5]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Seconds is not a valid value."); }

        try { F = Int32.Parse(Params[6]); }
        catch (Exception OO) { throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Milliseconds are not a valid value."); }

        // All seven parts go to the NumberFormatter constructor, whose exceptions are not caught
        // here, and the pattern passed to Mv includes three fraction digits.
        String OuT = (new NumberFormatter(I, J, K, B, M, S, F)).Mv("yyyy-MM-dd HH:mm:ss.fff");
        return (OuT);
    }
}

/// <summary>
/// Returns the day part of a date by delegating to a shared DayOfMonthFormatter.
/// </summary>
internal class DayFunction : FunctionBase, IFunction // Day() - done.
{
    /// <summary>
    /// Created once for the type and shared by every call instead of being built per evaluation.
    /// </summary>
    private static DayOfMonthFormatter dayFormatter = new DayOfMonthFormatter();

    public String GetInfo()
    {
        String S = "<mirorel:info title='DAY(date)' " +
                "desc='Returns the integer that specifies the day component of the specified date.'>" +
                "<ns prefix=SqlDate         name=http://www.provider.example/formatters/string />" +
                "<input name='date' desc='The datetime string that specifies the date.' req=true/>" +
                "<output desc='The integer that specifies the day of the specified date.' xs:type='int'/>" +
                "</mirorel:info>";
        return S;
    }

    public override String Evaluate(String[] Params)
    {
        // Exactly one argument, the date text, is required.
        if (Params.Length != 1)
            throw FunctionErrors.CreateException("DAY", "You must set one parameter.");

        // The date text is forwarded as the formatter's first argument with an empty parameter
        // array; this class neither parses nor validates that text itself.
        String OuT = dayFormatter.Evaluate(Params[0], new String[0]);
        return (OuT);
    }
}
}
