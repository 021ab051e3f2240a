/*
 * Entity for a student login row, carrying a navigation collection of its linked student records.
 */
namespace practice.Models
{
    using System.Collections.Generic;
    
    public class StdLogin
    {
        public StdLogin()
        {
            // Starting with an empty set means StdRecords is not null on a newly constructed
            // object.
            this.StdRecords = new HashSet<StdRecord>();
        }
    
        public int Id { get; set; }
        public string UserNameS { get; set; }
        public string PasswordS { get; set; }
    
        public virtual ICollection<StdRecord> StdRecords { get; set; }
    }
}
