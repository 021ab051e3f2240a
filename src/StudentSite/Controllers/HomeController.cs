using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using practice.Models;


namespace practice.Controllers
{
    public class HomeController : Controller
    {
        Database1Entities4 db = new Database1Entities4();

        public ActionResult studentsList()
        {
            var studentsList = db.StdRecords.ToList();
            return View(studentsList);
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
            db.StdRecords.Add(sr);
            db.SaveChanges();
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

        public ActionResult update(int id)
        {
            var updHome = db.StdRecords.Find(id);
            return View(updHome);

        }
        [HttpPost]
        public ActionResult updateConfirm(int id)
        {
            var std = db.StdRecords.Find(id);
            var name = Request["name"];
            std.Name = name;
            var fname = Request["father"];
            std.FName = fname;
            var phone = Request["phone"];
            std.Phone = phone;
            var email = Request["email"];
            std.Email = email;
            db.SaveChanges();
            return RedirectToAction("studentsList");
        }

        public ActionResult adminLogin1()
        {
            String username = Request["userName"];
            String password = Request["password"];
            List<AdmLogin> adm = db.AdmLogins.Where(al => al.UserNameA == username && al.PasswordA == password).ToList();
            if (adm.Count != 0)
            {
                return RedirectToAction("admHome");
            }
            else
            { 
            return RedirectToAction("adminLogin");
            }

        }

        public ActionResult deleteStudent(int id)
        {
            var del = db.StdRecords.Find(id);
            db.StdRecords.Remove(del);
            db.SaveChanges();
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

        public ActionResult admHome()
        {
            return View();
        }
        public ActionResult upload()
        {
            return View();
        }
        [HttpPost]
        public ActionResult Save()
        {
            for(int i=0; i<Request.Files.Count; i++)
            {
                var file = Request.Files[i];
                file.SaveAs(Server.MapPath("~/images/"+Path.GetFileName(file.FileName)));

            }
            return View("upload");
        }
        public ActionResult thanks()
        {
            return View();
        }

    }
}
