using System;
using System.ComponentModel.DataAnnotations;
using System.Web;

namespace DaltaNo.Models
{
    //This is the our input data object that we upload using the mass upload 
    //in the upload controller
    
    public class orderData
    {
        [Key]
        public int OrderId { get; set; }

        [DataType(DataType.DateTime)]
        [DisplayFormat(DataFormatString = "{0:M/dd/yyyy HH:mm}")]
        public DateTime OrderDate { get; set; }
        public string ProductsOrdered { get; set; }
        public string SKU { get; set; }
        public int qty { get; set; }
       
    }

    

    
}
