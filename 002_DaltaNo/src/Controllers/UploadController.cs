/*
 * Takes a CSV posted in the form field csv and stores it on disk through IFileStore. It then
 * streams the file's rows into the orderDatas table with a bulk copy, using the OrderDbContext
 * connection string. The true passed to CsvReader makes the reader treat the file's first row as
 * column names. AsyncUpload stores only the first posted file and returns its generated name,
 * without importing it.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Mvc;
using DaltaNo.Models;
using System.IO;
using LumenWorks.Framework.IO.Csv;
using ErikEJ.SqlCe;

namespace DaltaNo.Controllers
{
    public class UploadController : Controller
    {
        private IFileStore _fileStore = new DiskFileStore();

        public ActionResult Index()
        {

            return RedirectToAction("Upload");
        }

        [HttpGet]
        public ActionResult Upload()
        {
            return View();
        }

        [AcceptVerbs(HttpVerbs.Post)]
        public ActionResult Upload(string guid, string filename)
        {
            if (Request.Files["csv"] != null)
            {
                // The returned name is the file's name inside App_Data/uploads, which is why the
                // reader path appends it to that folder.
                guid = _fileStore.SaveUploadedFile(Request.Files["csv"]);
                filename = Request.Files["csv"].FileName;

                // using a csvreader library to upload the csv into the database
                using (CsvReader csv = new CsvReader(new StreamReader(Server.MapPath("~/App_Data/uploads/" + guid)), true))
                {
                    using (SqlCeBulkCopy bulk = new SqlCeBulkCopy(ConfigurationManager.ConnectionStrings["OrderDbContext"].ConnectionString))
                    {
                        bulk.DestinationTableName = "orderDatas";
                        bulk.WriteToServer(csv);
                    }
                }
            }

            return View("Completed");
        }

        public string AsyncUpload()
        {
            return _fileStore.SaveUploadedFile(Request.Files[0]);
        }

	}
}
