/*
 * Tests a feed connection by fetching the uri with parsedata set to FALSE and sending the result
 * straight to output. Any failure is rethrown as a CacheException that keeps only the original
 * message. With no uri, the test does nothing and succeeds.
 */
namespace RssDataProvider
{
    using System;

    internal class TestConnectionProcedure : ProcedureBase, IOperation
    {
        public string GetDescription() => "<mirorel:info desc='Tests a connection to the RSS Feed using the specified URL.'> <input name=url                        desc='The feed url' /><input name=user                       desc='The username used for authentication.' /><input name=password                   desc='The password used for authentication.' /><input name=authscheme                 desc='The authorization method to use. Only relevant if user and password are provided.' values='BASIC,DIGEST,NONE,NTLM,NEGOTIATE' default='NONE' /><input name=kerberostoken              desc='The kerberos token used for authentication.' /><input name=paramname#                 desc='The name for each parameter to pass with the request.'/><input name=paramvalue#                desc='The value for each parameter to pass with the request.'/><input name=cookie:*                   desc='Any cookies that should be added to the request.' /><output name='*'                       desc='Objects found.' /></mirorel:info>";

        public void Execute(ConfigSource p0)
        {
            this.InitArgs(p0);

            if (!StringUtil2.IsNullOrEmpty(this.m_cOps.Get("uri")))
            {
                try
                {
                    // With parsing off, only the fetch itself can fail the test.
                    this.m_cOps.Push("parsedata", "FALSE");
                    Ops.ExecOut(new XmlGetRowsOperation(), this.m_cOps);
                }
                catch (Exception e)
                {
                    throw new CacheException("Connection failed", e.Message);
                }
            }
        }
    }
}
