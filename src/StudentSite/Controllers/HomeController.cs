/*
 * Serves the student site's public pages and the admin's work on student records through one
 * Entity Framework context per controller instance. Registration posts to AddStudent, which
 * inserts the record and redirects to thanks. adminLogin1 checks credentials and sets the forms
 * authentication cookie that the [Authorize] actions require. Update, delete and upload are
 * anti-forgery-checked posts that redirect back to the list or show the upload view again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.Security;
using practice.Models;


namespace practice.Controllers
{
    public class HomeController : Controller
    {
        /// <summary>
        /// One context per controller instance, released in Dispose when the request ends.
        /// </summary>
        Database1Entities4 db = new Database1Entities4();

        [Authorize]
        public ActionResult studentsList()
        {
            // ToList runs the query here, so the view gets a materialized list rather than a live
            // query.
            return View(db.StdRecords.ToList());
        }

        public ActionResult Index()
        {
            return View();
        }
        public ActionResult contact()
        {
            return View();
        }
        public ActionResult about()
        {
            return View();
        }

        public ActionResult register()
        {
            return View();
        }

        public ActionResult AddStudent(StdRecord sr)
        {
            // Model binding fills sr from request fields with matching names, and SaveChanges then
            // inserts it.
            db.StdRecords.Add(sr);
            db.SaveChanges();
            // Redirecting instead of rendering means a browser refresh reloads thanks rather than
            // repeating the insert.
            return RedirectToAction("thanks");

        }

        public ActionResult timings()
        {
            return View();
        }

        public ActionResult facilities()
        {
            return View();
        }

        public ActionResult studentLogin()
        {
            return View();
        }

        [Authorize]
        public ActionResult update(int id)
        {
            var updHome = db.StdRecords.Find(id);
            // An unknown id returns 404 instead of passing a null model to the view.
            if (updHome == null) return HttpNotFound();
            return View(updHome);

        }
        [HttpPost]
        [Authorize]
        [ValidateAntiForgeryToken]
        public ActionResult updateConfirm(int id)
        {
            var std = db.StdRecords.Find(id);
            if (std == null) return HttpNotFound();
            // Only these four columns are overwritten and the rest keep their stored values; a
            // field missing from the form sets its column to null.
            std.Name = Request["name"];
            std.FName = Request["father"];
            std.Phone = Request["phone"];
            std.Email = Request["email"];
            db.SaveChanges();
            return RedirectToAction("studentsList");
        }

        public ActionResult adminLogin1()
        {
            String username = Request["userName"];
            String password = Request["password"];
            // Both user name and password must match a row, and any matching row counts as
            // success.
            List<AdmLogin> adm = db.AdmLogins.Where(al => al.UserNameA == username && al.PasswordA == password).ToList();
            if (adm.Count != 0)
            {
                // Passing false makes the cookie non-persistent, so the sign-in lasts only for the
                // browser session.
                FormsAuthentication.SetAuthCookie(username, false);
                return RedirectToAction("admHome");
            }
            else
            { 
            return RedirectToAction("adminLogin");
            }

        }

        [HttpPost]
        [Authorize]
        [ValidateAntiForgeryToken]
        public ActionResult deleteStudent(int id)
        {
            var del = db.StdRecords.Find(id);
            // An unknown id changes nothing and still redirects to the list.
            if (del != null)
            {
                db.StdRecords.Remove(del);
                db.SaveChanges();
            }
            return RedirectToAction("studentsList");


        }
       

        public ActionResult stdHome()
        {
            return View();
        }

        public ActionResult adminLogin()
        {
            return View();
        }

        [Authorize]
        public ActionResult admHome()
        {
            return View();
        }
        [Authorize]
        public ActionResult upload()
        {
            return View();
        }
        [HttpPost]
        [Authorize]
        [ValidateAntiForgeryToken]
        public ActionResult Save()
        {
            string[] pictures = { ".jpg", ".jpeg", ".png", ".gif", ".bmp" };
            for(int i=0; i<Request.Files.Count; i++)
            {
                var file = Request.Files[i];
                // Extensions are compared in lowercase, so photo.JPG passes as .jpg while
                // notes.txt, or a file with no name, is skipped.
                if (!pictures.Contains(Path.GetExtension(file.FileName).ToLowerInvariant())) continue;
                // GetFileName drops any directory part of the client's name, and a file of the
                // same name already in ~/images is replaced.
                file.SaveAs(Server.MapPath("~/images/"+Path.GetFileName(file.FileName)));

            }
            // Renders the upload view directly, without a redirect.
            return View("upload");
        }
        public ActionResult thanks()
        {
            return View();
        }

        protected override void Dispose(bool disposing)
        {
            // The context is disposed only when disposing is true.
            if (disposing) db.Dispose();
            base.Dispose(disposing);
        }

    }
}
