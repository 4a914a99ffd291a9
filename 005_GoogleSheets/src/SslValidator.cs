using System;


namespace GoogleSheets
{
  using System.Linq;
  
  /// <summary> * SSLStatusContainer is a class to contain the verification status and helper methods
	/// to perform SSL verification.
	/// </summary>
  internal class SslValidator {
    /// <summary> * This class is for internal use only.
    /// </summary>
    public void Publish()
    {
      if (this.collectAllStatuses)
      {
        this.CollectSslInfo();
      }
      this.CollectErrors();
      this.Config.PushOutput();
    }

    /// <summary> * This method updates the statistics maintained.
    /// </summary>
    public void Publish(string name, string value)
    {
      if (this.collectAllStatuses)
      {
        this.CollectSslInfo();
      }
      this.CollectErrors();
      this.Config.Log(name, value);
    }

    /// <summary> * Call this method at the beginning of a connection to update the block with details of the
		/// socket SSLStatus errors.
		/// </summary>
    public void CollectSslInfo()
    {
	  if (this.CertificateData != null && this.CertificateData.Length > 0) {
		  if (null == this.subject) {
			  CertificateParser parser = new CertificateParser();
			  parser.S(this.CertificateData);
			  this.effectiveDate = parser.m();
			  this.issuer = parser.Q();
			  this.serialNumber = parser.c();
			  this.expirationDate = parser.a();
			  this.subject = parser.o();
		  }
		  this.Config.AddOutput("ssl:effectivedate", this.effectiveDate);
		  this.Config.AddOutput("ssl:expirationdate", this.expirationDate);
		  this.Config.AddOutput("ssl:issuer", this.issuer);
		  this.Config.AddOutput("ssl:subject", this.subject);
		  this.Config.AddOutput("ssl:serialnum", this.serialNumber);				
	  }
	  if(!ErrorContext.fY(this.Config.GetInput("")) && BoolParser.IsTrue(this.Config.GetInput("")) && null != this.StatusCodes){
		  int i = 0;
		  for(;i < this.StatusCodes.R();i++){
			  this.Config.AddOutput("ssl:status#", (string)this.StatusCodes.s(i));
		  }
	  }
    }

    /// <summary> * This method adds the errors that occurred during verification to the row block.
    /// </summary>
    public void CollectErrors()
    {
      if (!(null == this.Errors || this.IsValid))
      {
		  int i = 0;
		  for(;i < this.Errors.R();i++){
			  this.Config.AddOutput("error#", (string)this.Errors.s(i));
		  }
      }
    }

    /// <summary> * This method logs the certificate if the logfile is not null.  For internal use only.	 
    /// @param logFile
    /// @param sslCert
    /// @param serverCert
    /// @param accepted  
    /// </summary>
    public static void LogVerificationSuccess(string logFile, string sslCert, byte[] serverCert, bool accepted)
    {
      try
      {
        if (!ErrorContext.fY(logFile))
        {
			LogWriter writer = LogWriter.ForFile(logFile);
			if(null != writer){
				int level = 4;
				string message = "Certificate verification succeeded! User Authorized SSL Cert: [{0}] Server Cert: [{1}] Accepted: {2}";
				string[] values = new string[3];
				values[0] = sslCert;
				values[1] = ErrorContext.aU(serverCert);
				values[2] = ErrorContext.fx(accepted);
				writer.WriteFormat(level, message, values);
			}
        }
      }
      catch (Exception)
      {
      }
    }

    /// <summary> * This method logs the certificates if the logfile is not null. For internal use only.
    /// @param logFile
    /// @param certChain
    /// @param serverSide  
    /// </summary>
    public static void LogCertificateChain(string logFile, ExpressionList<byte[]> certChain, bool serverSide)
    {
      try
      {
        if (!ErrorContext.fY(logFile))
        {
			LogWriter writer = LogWriter.ForFile(logFile);
			if(null != writer && null != certChain){
				TextBuilder builder = new TextBuilder();
				if(serverSide){
					builder.Append("Server Certs:\r\n");
				} else {
					builder.Append("Client Certs:\r\n");
				}
				int i = 0;
				for(;i < certChain.GetCount();i++){
					if(serverSide) {
						builder.Append("Server Cert");
					} else {
						builder.Append("Client Cert");
					}
					builder.Append(ErrorContext.KM("{0}: [{1}]\r\n", new string[]{string.Concat(i), ErrorContext.aU(certChain.ItemAt(i))}));
				}
				writer.WriteLine(5, builder.ToString());
			}
        }
      }
      catch (Exception)
      {
      }
    }

    /// <summary> * This method handles the verification of a single SSL server certificate.
    /// @param context
    /// @param certificate
    /// @param defaultResult
    /// @return  
    /// </summary>
    public static bool VerifyFromConfig(IRequestContext context, byte[] certificate, bool defaultResult)
    {
      bool result = defaultResult;
      if (null != context)
      {
		string sslCert = context.GetInput("sslcert");
		string logFile = context.GetInput("logfile");
		return SslValidator.VerifyCertificate(sslCert, logFile, certificate, defaultResult);
      }
      return result;
    }

    /// <summary> * This method is for handling the verification of the SSL certificate with available certificate strings
		/// and logging.
		/// </summary>
    public static bool VerifyCertificate(string sslCert, string logFile, byte[] serverCert, bool defaultResult)
    {
      bool result = false;
      string trusted = sslCert;
      ExpressionList<byte[]> serverCerts = null;
      try
      {
        if (null == trusted || 0 == trusted.Length || trusted.ToLower().Equals("trusted"))
        {
          SslValidator.LogVerificationSuccess(logFile, trusted, serverCert, defaultResult);
          return defaultResult;
        }
        if (trusted.Equals("*"))
        {
          SslValidator.LogVerificationSuccess(logFile, trusted, serverCert, true);
          return true;
        }
        SslValidator.CertificateCollector collector = new SslValidator.CertificateCollector();
        CertificateParser parser = new CertificateParser(collector);
        parser.N(9);
        parser.w(serverCert);
        parser.d();
        serverCerts = collector.GetCollected();
        string fingerprints = "";
        fingerprints = trusted.Replace(" ", "").Replace(":", "");
        CertificateParser reader = new CertificateParser();
        string[] entries = (-1 < fingerprints.IndexOf(";")) ? StringHelper.Substring(fingerprints, ";") : new string[]
        {
          fingerprints                    };
        foreach (string entry in entries)
        {
          for (int i = 0; i < serverCerts.GetCount(); i++)
          {
            reader.k();
            reader.S(serverCerts.ItemAt(i));
            if (StringHelper.EqualsIgnoreCase(entry, reader.B()))
            {
              SslValidator.LogVerificationSuccess(logFile, trusted, serverCert, true);
              return true;
            }
            else if (StringHelper.EqualsIgnoreCase(entry, reader.V()))
            {
              SslValidator.LogVerificationSuccess(logFile, trusted, serverCert, true);
              return true;
            }
          }
        }

        if (trusted.StartsWith("-----BEGIN RSA PUBLIC KEY-----"))
        {
			SslValidator.CertificateCollector keyCollector = new SslValidator.CertificateCollector();
			reader.k();
			reader.A(keyCollector);
			reader.N(9);
			reader.i(trusted);
			reader.d();
			ExpressionList<byte[]> trustedKeys = keyCollector.GetCollected();
			for (int i = 0; i < serverCerts.GetCount(); i++)
			{
				for (int j = 0; j < trustedKeys.GetCount(); j++)
				{
					if(ErrorContext.OD(serverCerts.ItemAt(i), trustedKeys.ItemAt(j))){
						SslValidator.LogVerificationSuccess(logFile, trusted, serverCert, true);
						return true;
					}
				}
			}
		}

      }
      catch (Exception)
      {
        result = false;
      }
      if (null != serverCerts)
      {
        SslValidator.LogCertificateChain(logFile, serverCerts, true);
      }
      return result;
    }

    public void OnMessage(string source, int code, string message) {
	}

    public void OnDetail(string name, string value) {
	}

    public void LogMessage(int level, string message) {
	  try{
			if(!ErrorContext.fY(this.Config.GetInput("showlog")) && BoolParser.IsTrue(this.Config.GetInput("showlog"))){
				this.Config.AddOutput("log#", message);
			}
		}catch(Exception){}
	}

    public void OnFinish(int code) {
	}

    public void OnCode(int code) {
	}

    public void AddError(int code, string message) {
	  this.Errors.Add(message);
	}

    public void ValidateCertificate(byte[] certificate, string subject, string issuer, string status, bool[] accept) {
		try {
			this.IsValid = accept[0] = SslValidator.VerifyFromConfig(this.Config, certificate, accept[0]);
			this.CertificateData = certificate;
		} catch (Exception) {
		}
	}

    public void AddStatus(string status) {
	  this.StatusCodes.Add(status);
	  try {
		  string logFile = this.Config.GetInput("logfile");
		  if (!ErrorContext.fY(logFile)) {
			  LogWriter writer = LogWriter.ForFile(logFile);
			  if (!ErrorContext.fY(this.Config.GetInput("connectionid"))) {
				  writer.WriteFormat(5, "[Connection {0}] [SSLStatus]: {1}", new string[] { this.Config.GetInput("connectionid"), status });
			  } else {
				  writer.WriteFormat(5, "[SSLStatus]: {1}", new string[] { this.Config.GetInput("connectionid"), status });
			  }
		  }
	  } catch (Exception) {
	  }
	}

	protected virtual void Initialize(IRequestContext context) {

	}

    /// <summary> * ArrayList for Verification Status of all certificate verifications.  
    /// </summary>
    protected internal ObjectList StatusCodes = new ObjectList();

    /// <summary> * The row block being associated with the verification statuses
    /// </summary>
    protected internal IRequestContext Config = null;

    protected internal byte[] CertificateData = null;

    /// <summary> * ArrayList for Errors, if any, occurring during the retrieval of verification status of all certificate verifications.
    /// </summary>
    protected internal ObjectList Errors = new ObjectList();

    /// <summary> * Boolean flag indicating if the certificate verification succeeded.
    /// </summary>
    protected internal bool IsValid = true;

    private string effectiveDate = null;

    /// <summary> * Certificate variables needed for processing row elements.
    /// </summary>
    private string expirationDate = null;

    private string issuer = null;

    private string subject = null;

    private string serialNumber = null;

    /// <summary> * Boolean flag indicating if the verification status block needs to be updated with all verification statuses
		/// that are retrieved during the entire connection duration or to be updated with only the verification statuses retrieved during
		/// the connection object creation.
		/// </summary>
    private bool collectAllStatuses = true;

    private sealed class CertificateCollector : ICertificateSink {
        private ExpressionList<byte[]> certificates;
		public void OnCertificateReceived(byte[] certificate, string subject, string issuer, string status, int depth, int result) {
		}

        public ExpressionList<byte[]> GetCollected()
        {
		  return certificates;
		}

        public void AddCertificate(byte[] certificate, string subject, string issuer, string status, bool accepted) {
			if(null == certificates){
				certificates = new ExpressionList<byte[]>();
			}
			certificates.Add(certificate);
		}

        public void OnProgress(int code, string message) {
		}


        public void OnEvent(string name, int code, string message, int flags) {
		}

        public void OnText(string text) {
		}
    }
  }
}
