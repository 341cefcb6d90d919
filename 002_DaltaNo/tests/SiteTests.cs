/*
 * Drives the order site over HTTP with one WebClient per test instance, and checks pages by
 * substring rather than by parsing them. Each instance makes its own product string, so its orders
 * can be told apart from the seeded ones and from other tests' orders. Create posts an order with
 * that product, and Id scrapes the index for that order's Details link, so Id only finds something
 * after Create has run. The site address comes from the PORT variable, or 8080 when it is unset.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace DaltaNo.Tests
{
    // Over HTTP against the site in its host, which `./run.sh test` starts on a new database.
    public class SiteTests
    {
        private static readonly string Site = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("PORT") ?? "8080") + "/";
        private readonly WebClient client = new WebClient();
        /// <summary>
        /// Format "N" gives 32 hex digits with no hyphens, so the string goes unescaped into a form
        /// body and into the regex in Id.
        /// </summary>
        private readonly string product = Guid.NewGuid().ToString("N");

        private string Get(string path) => client.DownloadString(Site + path);

        private string Post(string path, string form)
        {
            client.Headers[HttpRequestHeader.ContentType] = "application/x-www-form-urlencoded";
            // The form string must already be URL-encoded, as Create does with + for the space and
            // %3A for the colon.
            return client.UploadString(Site + path, form);
        }

        private string Create() => Post("Home/Create", "OrderDate=2012-01-02+10%3A00&ProductsOrdered=" + product + "&SKU=SKU-1&qty=2");

        // The id in the Details link of the listed order with this test's product.
        private string Id() => Regex.Match(Get(""), product + ".*?/Home/Details/(\\d+)", RegexOptions.Singleline).Groups[1].Value;

        [Fact]
        public void IndexListsTheOrdersSeededOnANewDatabase()
        {
            var index = Get("");
            Assert.Contains("The One Ring to Bind Them", index);
            Assert.Contains("The One Ring to Rule Them", index);
        }

        [Fact]
        public void DetailsShowsOneOrder()
        {
            Create();
            var details = Get("Home/Details/" + Id());
            Assert.Contains(product, details);
            Assert.Contains("SKU-1", details);
        }

        [Fact]
        public void CreateAddsAnOrderAndShowsTheFormAgainForInvalidInput()
        {
            Assert.Contains(product, Create());
            var form = Post("Home/Create", "OrderDate=soon&ProductsOrdered=never&SKU=SKU-2&qty=1");
            // &#39; is the HTML-encoded apostrophe, because the binding error message is shown
            // HTML-encoded.
            Assert.Contains("The value &#39;soon&#39; is not valid for OrderDate.", form);
            // The rejected order must not be stored, so its product text must be absent from the
            // list.
            Assert.DoesNotContain("never", Get(""));
        }

        [Fact]
        public void EditChangesAnOrderAndShowsTheFormAgainForInvalidInput()
        {
            Create();
            var id = Id();
            Assert.Contains("value=\"" + id + "\"", Get("Home/Edit/" + id));
            // qty=many cannot bind to a number, so the edit form returns with an error. The valid
            // post after it changes the SKU to SKU-9.
            Assert.Contains("is not valid for qty", Post("Home/Edit/" + id, "OrderId=" + id + "&OrderDate=2012-01-02&ProductsOrdered=x&SKU=x&qty=many"));
            Post("Home/Edit/" + id, "OrderId=" + id + "&OrderDate=2012-01-02&ProductsOrdered=" + product + "&SKU=SKU-9&qty=9");
            Assert.Contains("SKU-9", Get("Home/Details/" + id));
        }

        [Fact]
        public void DeleteRemovesAnOrderAfterItsConfirmationPage()
        {
            Create();
            var id = Id();
            Assert.Contains("Are you sure", Get("Home/Delete/" + id));
            // An empty body is enough to confirm, and the page sent back must no longer list the
            // product.
            Assert.DoesNotContain(product, Post("Home/Delete/" + id, ""));
        }

        [Fact]
        public void UploadedOrdersShowInTheList()
        {
            // A random id from 1000000 up to 1999999 makes a clash with earlier runs' OrderIds
            // unlikely. The second row uses id + 1.
            var id = new Random().Next(1000000, 2000000);
            // The multipart body is written by hand with the boundary "part". Its csv field holds
            // a header line and two rows whose dates use two different formats.
            client.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=part";
            var page = client.UploadString(Site + "Upload/Upload", "--part\r\nContent-Disposition: form-data; name=\"csv\"; filename=\"orders.csv\"\r\n\r\n"
                + "OrderId,OrderDate,ProductsOrdered,SKU,qty\r\n" + id + ",2011-06-02 10:00," + product + ",SKU-3,3\r\n"
                + (id + 1) + ",6/3/2011 11:30,second " + product + ",SKU-4,4\r\n--part--\r\n");
            Assert.Contains("Completed", page);
            var index = Get("");
            Assert.Contains("/Home/Details/" + id, index);
            Assert.Contains("second " + product, index);
        }

        [Fact]
        public void AsyncUploadSavesEachFileUnderANameOfItsOwn()
        {
            var file = Path.GetTempFileName();
            File.WriteAllText(file, product);
            // The response body is the name under which the file was stored. Two uploads of the
            // same file must get different names.
            var name = Encoding.UTF8.GetString(client.UploadFile(Site + "Upload/AsyncUpload", file));
            Assert.NotEqual(name, Encoding.UTF8.GetString(client.UploadFile(Site + "Upload/AsyncUpload", file)));
            // The first upload is read back from App_Data/uploads, found relative to the test
            // binaries, and must hold the product text.
            Assert.Equal(product, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data/uploads", name)));
        }

        [Fact]
        public void AnActionThatThrowsShowsTheErrorPage()
        {
            // Details with no id must fail with status 500. WebClient raises that as a
            // WebException whose Response still carries the error page.
            var error = Assert.Throws<WebException>(() => Get("Home/Details"));
            Assert.Equal(HttpStatusCode.InternalServerError, ((HttpWebResponse)error.Response).StatusCode);
            Assert.Contains("an error occurred", new StreamReader(error.Response.GetResponseStream()).ReadToEnd());
        }
    }
}
