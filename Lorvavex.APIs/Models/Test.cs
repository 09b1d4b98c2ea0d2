namespace Lorvavex.APIs.Models
{
    /// <summary>
    /// One entry of TestService's sample list.
    /// </summary>
    internal class Test : ITest
    {
        public Test(string name, int id)
        {
            Name = name;
            Id = id;
        }

        public string Name { get; set; }
        public int Id { get; set; }
    }
}
