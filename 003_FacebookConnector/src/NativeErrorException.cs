/*
 * Exception that wraps an EngineException, taking its message from x() and its numeric code from
 * u(). The code is added to serialized data under "code".
 */
using System;
using System.Data.CData.Facebook;
using System.Security.Permissions;
using System.Runtime.Serialization;
using FacebookConnector;


namespace FacebookConnector
{
	internal class NativeErrorException : System.SystemException
	{

		[SecurityPermissionAttribute(SecurityAction.Demand, SerializationFormatter = true)]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData(info, context);
			info.AddValue("code", code);
		}
		
		/// <summary>
		/// Stays -1 unless the inner exception is an EngineException.
		/// </summary>
		private int code = - 1;
		
		public NativeErrorException() : base()
		{
			
		}
		
		/// <summary>
		/// The EngineException is both the message source and the inner exception, so the other
		/// constructor picks up its code.
		/// </summary>
		internal NativeErrorException(EngineException error) : this(error.x(), (System.Exception) error)
		{
			
		}
		
		public NativeErrorException(string message, System.Exception innerException) : base(message, innerException)
		{
			bool notEngineError = innerException == null || !(innerException is EngineException);
			if (!notEngineError)
			{
				code = ((EngineException) innerException).u();
			}
		}
	}
}
