/*
 * Flag values naming the authentication schemes an API filter accepts; combinable bitwise.
 */
using System;
using System.Web;

namespace Lorvavex.APIs
{
    [Flags]
    public enum ApiAuthenticationType
    {
        None = 0,
        Basic = 1,
        Token = 2,
        Web = 4
    }
}
