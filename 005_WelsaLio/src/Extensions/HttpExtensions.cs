using System;
using System.Net;
using System.Text;

namespace WelsaLio.Extensions;

public static class HttpExtensions
{
    /// <summary>
    /// Latin-1 maps each char below 256 to one byte, so the Base64 encodes one byte per such
    /// character.
    /// </summary>
    private static Encoding Latin1 = Encoding.GetEncoding("ISO-8859-1");

    /// <summary>
    ///     Adds basic authentication header to HTTPWebrequest header.
    /// </summary>
    /// <param name="request">HTTPWebRequest to add header to</param>
    /// <param name="username">Username</param>
    /// <param name="password">Password</param>
    public static void AddBasicAuthentication(this HttpWebRequest request, string username, string password)
    {
        // A colon in the username would be read as the separator, since the pair is joined with
        // the first colon.
        string authInfo = Convert.ToBase64String(Latin1.GetBytes(username + ":" + password));
        request.Headers.Add("Authorization", "Basic " + authInfo);
    }
}
