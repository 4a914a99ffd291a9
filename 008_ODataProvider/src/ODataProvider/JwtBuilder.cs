/*
 * Builds a signed JWT from an OAuthContext. BuildToken checks the certificate settings, builds the
 * header and claims JSON, passes each through StringHelper.bT, and signs "header.claims" through
 * Sign. It then joins header, claims and StringHelper.bs of the signature with dots. The JSON is
 * written by hand: OpenObject, then AddProperty per value, each ending in a comma, then
 * CloseObject to drop the last comma and close the brace.
 */
namespace ODataProvider {
using System;

// The JWT assertion builder of the OAuth flow.

internal class JwtBuilder {
	private OAuthContext context;
	internal static string Create(OAuthContext oauth)
	{
		JwtBuilder builder=new JwtBuilder(oauth);
		string token=builder.BuildToken();
		return token;
	}
	internal JwtBuilder(OAuthContext oauth)
	{
		context=oauth;
	}
	/// <summary>
	/// Uses hash algorithm setting 2 with a certificate loaded from store type, store, password and
	/// subject, signs the UTF-8 bytes of data, and returns the processor's output.
	/// </summary>
	internal byte[] Sign(string data, int storeType, string store, string storePassword, string subject)
	{
		byte[] signature=null;
		RsaProcessor rsa=new RsaProcessor(null,new object());
		rsa.SetHashAlgorithm(2);
		rsa.SetCertificate(new Certificate(storeType,store,storePassword,subject));
		rsa.SetMemoryInput(StringHelper.ToUtf8Bytes(data));
		rsa.Execute();
		signature=rsa.GetOutput();
		byte[] result=signature;
		return result;
	}
	/// <summary>
	/// typ and alg come first, followed by every token data entry, which can repeat a key already
	/// written.
	/// </summary>
	internal string BuildHeader()
	{
		CamlStringBuilder header=new CamlStringBuilder();
		OpenObject(header);
		AddProperty(header,"typ",(object)"JWT");
		AddProperty(header,"alg",(object)context.GetJwtSignatureAlgorithm());
		NameValueStore tokenData=context.GetTokenData();
		KeyEnumerator keys=tokenData.i();
		while(keys.Dn())
		{
		string key=keys.DS().ToString();
		AddProperty(header,key,tokenData.r(key));
		}
		CloseObject(header);
		string json=header.ToString();
		return json;
	}
	internal string BuildClaims()
	{
		CamlStringBuilder claims=new CamlStringBuilder();
		OpenObject(claims);
		// iat is whole seconds since the Unix epoch in UTC, and exp is iat plus the validity time:
		// iat 1000000 with validity 3600 gives exp 1003600.
		int validity=context.GetJwtValidityTime();
		System.DateTime epoch=new System.DateTime(1970,1,1,0,0,0,0,System.DateTimeKind.Utc);
		System.DateTime now=System.DateTime.Now.ToUniversalTime();
		long issuedAt=((long)now.Subtract(epoch).TotalSeconds);
		// The issuer is required; scope and audience are written only when set, and an empty
		// subject is dropped by AddProperty.
		if(StringHelper.IsNullOrEmpty(context.GetJwtIssuer()))
		{
		throw OAuthMessages.CreateException("OAuthException","The OAuth JWT Issuer, OAuth JWT Scope, OAuth JWT Audience properties must be specified.",new object[0]);
		}
		if(!StringHelper.IsNullOrEmpty(context.GetJwtScope()))
		{
		AddProperty(claims,"scope",context.GetJwtScope());
		}
		if(!StringHelper.IsNullOrEmpty(context.GetJwtAudience()))
		{
		AddProperty(claims,"aud",context.GetJwtAudience());
		}
		AddProperty(claims,"iss",context.GetJwtIssuer());
		AddProperty(claims,"iat",issuedAt);
		AddProperty(claims,"exp",issuedAt+validity);
		AddProperty(claims,"sub",context.GetJwtSubject());
		NameValueStore sessionData=context.GetSessionData();
		KeyEnumerator keys=sessionData.i();
		while(keys.Dn())
		{
		string key=keys.DS().ToString();
		AddProperty(claims,key,sessionData.r(key));
		}
		CloseObject(claims);
		string json=claims.ToString();
		return json;
	}
	internal void OpenObject(CamlStringBuilder builder)
	{
		builder.vQ("{");
	}
	/// <summary>
	/// Skips null values and empty strings. Strings are quoted, booleans are lowercased ("True" →
	/// true) and left bare like numbers, and every value goes through StringHelper.sx first. Each
	/// property ends with a comma for CloseObject to trim.
	/// </summary>
	internal void AddProperty(CamlStringBuilder builder, string name, object value)
	{
		if(value!=null&&(!(value is string)||!StringHelper.IsNullOrEmpty(value.ToString())))
		{
		builder.vQ("\""+name+"\""+":");
		if(value is string)
		{
		builder.vQ("\"");
		}
		if(value is bool)
		{
		builder.vQ(StringHelper.sx(value.ToString().ToLower(),false));
		}
		else
		{
		builder.vQ(StringHelper.sx(value.ToString(),false));
		}
		if(value is string)
		{
		builder.vQ("\"");
		}
		builder.vQ(",");
		}
	}
	/// <summary>
	/// "{"typ":"JWT"," loses its last comma and gains "}"; an object with no properties, "{",
	/// becomes "{}".
	/// </summary>
	internal string CloseObject(CamlStringBuilder builder)
	{
		string json;
		if(TextHelper.Substring(builder,builder.X()-1).Equals(","))
		{
		builder.a(builder.X()-1,builder.X());
		}
		if(!TextHelper.Substring(builder,builder.X()-1).Equals("}"))
		{
		builder.vQ("}");
		}
		json=builder.ToString();
		return json;
	}
	internal string BuildToken()
	{
		int storeType=context.GetJwtCertStoreType();
		string store=context.GetJwtCertStore();
		string storePassword=context.GetJwtCertStorePassword();
		string subject=context.GetJwtCertSubject();
		string algorithm=context.GetJwtSignatureAlgorithm();
		if(StringHelper.IsNullOrEmpty(store)||StringHelper.IsNullOrEmpty(subject)||storeType<=0)
		{
		throw OAuthMessages.CreateException("OAuthException","The OAuth JWT Store Path, OAuth JWT Store Password, OAuth JWT Scope properties must be specified.",new object[0]);
		}
		string header=StringHelper.bT(BuildHeader());
		string claims=StringHelper.bT(BuildClaims());
		// The algorithm is checked only after header and claims are built, so a missing issuer is
		// reported before an algorithm other than exactly "RS256".
		if(StringHelper.IsNullOrEmpty(algorithm)||!algorithm.Equals("RS256"))
		{
		throw OAuthMessages.CreateException("OAuthException","Unknown JWT signature algorithm.",new object[0]);
		}
		string signature=StringHelper.bs(Sign(header+"."+claims,storeType,store,storePassword,subject));
		string[] parts=new string[5];
		parts[0]=header;
		parts[1]=".";
		parts[2]=claims;
		parts[3]=".";
		parts[4]=signature;
		string token=System.String.Concat(parts);
		return token;
	}
}
}
