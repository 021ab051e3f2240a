/*
 * Asks at the console for a girlfriend's name, age, hobbies, height and weight, stores them in one
 * GirlFriend, prints all five back, then waits for Enter.
 */
using System;

namespace Practice
{
    class Program
    {
        static void Main(string[] args)
        {
            GirlFriend girlFriend = new GirlFriend();
            Console.WriteLine("input these message you will get your girlfriend(funny)!");
            Console.WriteLine("input your gf's name");
            girlFriend.Name = Console.ReadLine();
            Console.WriteLine("input your gf's age");
            // Convert.ToInt32 throws on non-numeric or out-of-range text and nothing catches it;
            // null from closed input becomes 0.
            girlFriend.Age = Convert.ToInt32(Console.ReadLine());
            Console.WriteLine("input your gf's hobbies");
            girlFriend.Hobbies = Console.ReadLine();
            Console.WriteLine("input your gf's height");
            girlFriend.Height = Convert.ToInt32(Console.ReadLine());
            Console.WriteLine("input your gf's weight");
            girlFriend.Weight = Convert.ToInt32(Console.ReadLine());
            Console.WriteLine("This is your girlfriend's info");
            Console.Write("Name:{0}\nAge:{1}\nHobbies:{2}\nHeight:{3}\nWeight:{4}", girlFriend.Name, girlFriend.Age, girlFriend.Hobbies, girlFriend.Height, girlFriend.Weight);
            // Keeps the window open until Enter.
            Console.ReadLine();
        }
    }
}
