/*
 * Entity Framework context built from the Database1Entities4 connection string, exposing the three
 * tables.
 */
namespace practice.Models
{
    using System.Data.Entity;
    using System.Data.Entity.Infrastructure;

    public class Database1Entities4 : DbContext
    {
        public Database1Entities4()
            : base("name=Database1Entities4")
        {
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            // Throwing here stops Code First from building the model, so the mapping must come
            // from model metadata named in the connection string.
            throw new UnintentionalCodeFirstException();
        }
    
        public DbSet<AdmLogin> AdmLogins { get; set; }
        public DbSet<StdLogin> StdLogins { get; set; }
        public DbSet<StdRecord> StdRecords { get; set; }
    }
}
