/*
 * Four plain data classes with auto-properties and no logic or validation; GirlFriend holds the
 * name, age, hobbies, height and weight that Main reads from the console and prints.
 */
namespace Practice
{
    class GirlFriend
    {
        public string Name { get; set; }
        public int Age { get; set; }
        public string Hobbies { get; set; }
        public int Height { get; set; }
        public int Weight { get; set; }


    }
    class Student
    {
        public string Name { get; set; }
        public string Sex { get; set; }
        public int Age { get; set; }

    }
    class Address
    {
        public string Name { get; set; }
        public string Saddress { get; set; }
    }
    class Tel
    {
        public string Name { get; set; }
        public string Telephone { get; set; }
    }
}
