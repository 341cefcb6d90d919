/*
 * Serves the list, detail, create, edit and delete pages for orders, all through one
 * OrderDbContext held by the controller instance. Each GET action loads an order by key with Find
 * and hands it to a view. Each POST action saves only when model binding produced a valid
 * orderData; otherwise it shows the form again with the posted values. Successful writes redirect
 * to Index, so refreshing the page does not repeat the post.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using DaltaNo.Models;
using System.Data;
using System.Data.Entity;

namespace DaltaNo.Controllers
{
    public class HomeController : Controller
    {
        /// <summary>
        /// The context is created with the controller and released in Dispose, so all work in one
        /// request shares the same change tracker.
        /// </summary>
        private OrderDbContext db = new OrderDbContext();

        public ViewResult Index()
        {
            return View(db.Orders.ToList());
        }

        public ViewResult Details(int id)
        {
            orderData orderdata = db.Orders.Find(id);
            return View(orderdata);
        }

        public ActionResult Create()
        {
            return View();
        }


        [HttpPost]
        public ActionResult Create(orderData orderdata)
        {
            if (ModelState.IsValid)
            {
                db.Orders.Add(orderdata);
                db.SaveChanges();
                return RedirectToAction("Index");
            }

            return View(orderdata);
        }

        public ActionResult Edit(int id)
        {
            orderData orderdata = db.Orders.Find(id);
            return View(orderdata);
        }

        [HttpPost]
        public ActionResult Edit(orderData orderdata)
        {
            if (ModelState.IsValid)
            {
                // The posted object is not tracked by the context. Marking it Modified makes
                // SaveChanges write all its columns as an update keyed by OrderId, without reading
                // the row first.
                db.Entry(orderdata).State = EntityState.Modified;
                db.SaveChanges();
                return RedirectToAction("Index");
            }
            return View(orderdata);
        }

        public ActionResult Delete(int id)
        {
            orderData orderdata = db.Orders.Find(id);
            return View(orderdata);
        }

        /// <summary>
        /// The GET Delete already has the signature Delete(int), so this method needs a different
        /// C# name. ActionName keeps it on the same Delete URL.
        /// </summary>
        [HttpPost, ActionName("Delete")]
        public ActionResult DeleteConfirmed(int id)
        {
            orderData orderdata = db.Orders.Find(id);
            db.Orders.Remove(orderdata);
            db.SaveChanges();
            return RedirectToAction("Index");
        }

        protected override void Dispose(bool disposing)
        {
            db.Dispose();
            base.Dispose(disposing);
        }
    }
}
