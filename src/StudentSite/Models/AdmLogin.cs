/*
 * Entity for an admin account row, matched on user name and password by adminLogin1.
 */
namespace practice.Models
{
    public class AdmLogin
    {
        public int Id { get; set; }
        public string UserNameA { get; set; }
        public string PasswordA { get; set; }
    }
}
