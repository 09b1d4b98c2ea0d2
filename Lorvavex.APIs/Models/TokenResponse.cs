namespace Lorvavex.APIs.Models
{
    /// <summary>
    /// Answer of api/login: the JWT to send back as "Authorization: Bearer {Token}".
    /// </summary>
    public class TokenResponse
    {
        public TokenResponse(string token)
        {
            Token = token;
        }

        public string Token { get; set; }
    }
}
