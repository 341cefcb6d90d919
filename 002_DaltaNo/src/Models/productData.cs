using System.Web;

namespace DaltaNo.Models
{
    // this is the product information defining costs per product 
    // could potentially contain additional information for a more fleshes out product 
    // data sheet
    public class productData
    {
        public int ID { get; set; }
        public string SKU { get; set; }
        public decimal cost { get; set; }
    }
}
