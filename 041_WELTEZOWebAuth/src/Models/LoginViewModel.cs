namespace WELTEZO.WebAuth.Models
{
    /// <summary>
    /// The sign-in form: user name and password.
    /// </summary>
    public class LoginViewModel
    {
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
