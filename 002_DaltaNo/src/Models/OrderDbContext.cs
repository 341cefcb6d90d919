/*
 * Entity Framework context with orders in Orders and product costs in Invoice.
 */
using System.Data.Entity;
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace DaltaNo.Models
{
    public class OrderDbContext : DbContext
    {
        public DbSet<orderData> Orders { get; set; }
        public DbSet<productData> Invoice { get; set; }
}
}
