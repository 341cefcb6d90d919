/*
 * Saves a posted file and returns the name of the stored copy.
 */
using System.Web;

namespace DaltaNo.Models
{
    public interface IFileStore
    {
        string SaveUploadedFile(HttpPostedFileBase fileBase);
    }
}
