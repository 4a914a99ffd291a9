/*
 * Sorts errors into configuration, authentication, syntax, network, permission, API limit or
 * other. OtherError is the default.
 */
namespace System.Data.CData.SharePoint
{
    public enum ExceptionKind
    {
        OtherError,
        ConfigurationError,
        AuthenticationError,
        SqlSyntaxError,
        NetworkError,
        PermissionsError,
        ApiLimitError
    }

}
