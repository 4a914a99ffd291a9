/*
 * Builds a time string from hour, minute, seconds, fractions and precision arguments. All five are
 * parsed first, and each parse failure becomes a function error naming that part. Ranges are
 * checked only afterwards, with ApiException, so a non-numeric minute is reported even when the
 * hour is out of range. The time parts are joined without zero padding, and the fraction digits
 * are fitted to the precision.
 */
using System;

namespace GoogleSheets
{
    internal class TimeFromPartsFunction : FunctionBase, IFunction
    {
        public string GetInfoXml()
        {
            string result = "<mirorel:info title='TIMEFROMPARTS(integer_hour, integer_minute, integer_seconds, integer_fractions, integer_precision)' desc='Returns the time value for the specified time and with the specified precision.'><ns prefix=SqlDate         name=http://www.vendor.example/formatters/string /><input name='hour' desc='The integer expression specifying the hour.' req='true'/><input name='minute' desc='The integer expression specifying the minute.' req='true'/><input name='seconds' desc='The integer expression specifying the seconds.' req='true'/><input name='fractions' desc='The integer expression specifying the fractions of the second.' req='true'/><input name='precision ' desc='The integer expression specifying the precision of the fraction.' req='true'/><output desc='The datetime value for the specified time and with the specified precision.' xs:type='datetime'/></mirorel:info>";
            return result;
        }

        public override string Evaluate(string[] args)
        {
            // Exactly five arguments are required; a missing precision is not given a default.
            if (args.Length != 5)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "You must set five parameters.", new object[0]);
            }
            int hour;
            try
            {
                // Any int.Parse failure, including null text or overflow, is caught and rethrown
                // as an error specific to the hour.
                hour = int.Parse(args[0]);
            }
            catch (Exception)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Hour is not a valid value.", new object[0]);
            }
            int minute;
            try
            {
                minute = int.Parse(args[1]);
            }
            catch (Exception)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Minutes is not a valid value.", new object[0]);
            }
            int seconds;
            try
            {
                seconds = int.Parse(args[2]);
            }
            catch (Exception)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Seconds is not a valid value.", new object[0]);
            }
            int fractions;
            try
            {
                fractions = int.Parse(args[3]);
            }
            catch (Exception)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Fraction is not valid.", new object[0]);
            }
            int precision;
            try
            {
                precision = int.Parse(args[4]);
            }
            catch (Exception)
            {
                throw FunctionErrors.CreateException(ErrorContext.GetFunctionName(this), "Precision parameter is not valid.", new object[0]);
            }
            // Hour must be 0–23, minute and seconds 0–59, and precision 0–7. Fractions gets no
            // range check here.
            if (hour < 0 || hour > 23)
            {
                throw new ApiException(ErrorContext.GetFunctionName(this), "Value of hour does not fall into the valid range.");
            }
            if (minute < 0 || minute > 59)
            {
                throw new ApiException(ErrorContext.GetFunctionName(this), "Value of minute does not fall into the valid range.");
            }
            if (seconds < 0 || seconds > 59)
            {
                throw new ApiException(ErrorContext.GetFunctionName(this), "Value of seconds does not fall into the valid range.");
            }
            if (precision < 0 || precision > 7)
            {
                throw new ApiException(ErrorContext.GetFunctionName(this), "Value of precision does not fall into the valid range.");
            }
            // Parts are not zero-padded, so 9, 5 and 3 give "9:5:3".
            string result = hour + ":" + minute + ":" + seconds;
            string fractionText = fractions + "";
            // Shorter fraction digits are padded on the left to the precision; fractions 5 with
            // precision 3 gives "005".
            if (precision > fractionText.Length)
            {
                for (int i = precision - fractionText.Length; i > 0; i--)
                {
                    fractionText = "0" + fractionText;
                }
            }
            else if (precision <= 0)
            {
                // Precision 0 drops the fraction entirely, whatever its value.
                fractionText = "";
            }
            else
            {
                // When the fraction has at least as many digits as the precision,
                // StringHelper.Substring gets start 0 and the precision, so fractions 12345 at
                // precision 3 keeps "123".
                fractionText = StringHelper.Substring(fractionText, 0, precision);
            }
            // The dot is added only when digits remain, so 13, 30, 15, 5, 3 gives "13:30:15.005",
            // while precision 0 gives "13:30:15".
            if (fractionText.Length > 0)
            {
                result = result + "." + fractionText;
            }
            return result;
        }
    }
}
