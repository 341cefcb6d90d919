/*
 * Drops and recreates the database whenever the model no longer matches it, then seeds two sample
 * orders. Application_Start registers this initializer, so the first use of OrderDbContext after a
 * model change also erases any uploaded orders.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Web;

namespace DaltaNo.Models
{
    public class OrdersInitializer : DropCreateDatabaseIfModelChanges<OrderDbContext>
    {
        protected override void Seed(OrderDbContext context)
        {
            var orders = new List<orderData>
            {
                new orderData { OrderId = 123456789, OrderDate = DateTime.Parse("6/1/2011 14:30"), SKU = "RBSKU-123", ProductsOrdered = "The One Ring to Bind Them", qty = 1},
                new orderData { OrderId = 456789123, OrderDate = DateTime.Parse("6/1/2011 14:30"), SKU = "RBSKU-321", ProductsOrdered = "The One Ring to Rule Them", qty = 1},
            };

            // Adding the orders to the context is enough, because the base initializer calls
            // SaveChanges after Seed returns.
            orders.ForEach(d => context.Orders.Add(d));
        }
    }
}
