/*
 * Saves each upload under App_Data/uploads with a new GUID plus .csv as its name, so two uploads
 * get distinct names. It returns that name so callers can find the file again.
 */
using System;
using System.Web;
using System.IO;
using System.Web.Hosting;

namespace DaltaNo.Models
{
    internal class DiskFileStore : IFileStore
    {
        private string _uploadsFolder = HostingEnvironment.MapPath("~/App_Data/uploads");

        public string SaveUploadedFile(HttpPostedFileBase fileBase)
        {
            var fileName = Guid.NewGuid() + ".csv";
            fileBase.SaveAs(GetDiskLocation(fileName));

            return fileName;
        }

        private string GetDiskLocation(string identifier)
        {
            return Path.Combine(_uploadsFolder, identifier);
        }
    }
}
