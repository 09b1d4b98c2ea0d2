/*
 * Keeps an in-memory list of Test records seeded with six entries and offers get, add, update and
 * remove on it. Incoming ITest items are always copied into new Test objects through Convert
 * before they enter the list, and updates find their target by Id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using Lorvavex.APIs.Models;

namespace Lorvavex.APIs.Data
{
    /// <summary>
    /// Holds a process-wide sample list shared by every request; List&lt;T&gt; is not synchronized,
    /// so adds, updates and removes are serialized with a lock.
    /// </summary>
    internal static class TestService
    {
        private static readonly object syncRoot = new object();

        private static readonly List<Test> tests = new List<Test>
                                                   {
            new Test("alex", 11),
            new Test("sam", 1),
            new Test("jordan", 7),
            new Test("casey", 17),
            new Test("riley", 2),
            new Test("morgan", 16)
        };

        internal static List<Test> GetTests()
        {
            // Hands out the live list itself, so callers see later changes and read it without
            // taking syncRoot.
            return tests;
        }

        internal static bool Remove(Test test)
        {
            try
            {
                lock (syncRoot) tests.Remove(test);
                // True is returned whether or not the item was found, because the result of
                // List.Remove is not used; false comes only from an exception.
                return true;
            }
            catch
            {
                return false;
            }
        }

        internal static Test Add(ITest item)
        {
            var newitem = Convert(item);
            lock (syncRoot) tests.Add(newitem);
            return newitem;
        }

        internal static bool Update(int id, ITest item)
        {
            lock (syncRoot)
            {
                var currItem = tests.Where(l => l.Id == id).FirstOrDefault();
                var newitem = Convert(item);

                // When no entry has the Id, currItem is null and IndexOf returns -1, since the
                // list never holds null entries.
                var index = tests.IndexOf(currItem);
                if (index == -1)
                    return false;

                // The replacement keeps the slot but takes its Id from item: Update(7, item with
                // Id 9) puts a new Test with Id 9 at index 2, where jordan was.
                tests[index] = newitem;
                return true;
            }
        }

        internal static Test Convert(ITest test)
        {
            return new Test(test.Name, test.Id);
        }
    }
}
