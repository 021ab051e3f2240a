/*
 * A student's record: Name, FName, phone and email, with an optional StdLogin linked through the
 * nullable StdLoginId.
 */
namespace practice.Models
{
    public class StdRecord
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string FName { get; set; }
        public string Phone { get; set; }
        public string Email { get; set; }
        public int? StdLoginId { get; set; }

        public virtual StdLogin StdLogin { get; set; }
    }
}
