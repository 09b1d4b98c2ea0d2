using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Lorvavex.APIs.Models.Interfaces;

namespace Lorvavex.APIs.Util
{
    /// <summary>
    /// Lists of repository versions: grouped by family, and ordered as the page asks.
    /// </summary>
    public static class FamilyMember
    {
        /// <summary>
        /// The first version met of each family (FamilyIdentifier in any case) stays in the list;
        /// the family's other versions go, in the order met, under its Children. The management
        /// lists give each family newest version first.
        /// </summary>
        public static List<T> GetChildren<T, TChild>(this List<T> list)
            where T : class, TChild, IChield<TChild>
            where TChild : class, IFamilyMember, new()
        {
            var parents = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
            var result = new List<T>();
            foreach (T item in list)
            {
                T parent;
                if (parents.TryGetValue(item.FamilyIdentifier ?? string.Empty, out parent))
                {
                    parent.Children.Add(ToChild<T, TChild>(item));
                }
                else
                {
                    item.Children = new List<TChild>();
                    parents.Add(item.FamilyIdentifier ?? string.Empty, item);
                    result.Add(item);
                }
            }
            return result;
        }

        /// <summary>
        /// Orders the list, and the Children of each item, by the property named (any case). A
        /// blank or unknown name leaves the order as it is.
        /// </summary>
        public static List<T> FrontOrder<T, TChild>(string orderbyFieldName, bool orderAscending, List<T> list)
            where T : IChield<TChild>
        {
            if (list == null || string.IsNullOrWhiteSpace(orderbyFieldName)) return list;
            foreach (T item in list.Where(i => i.Children != null))
            {
                item.Children = Order(item.Children, orderbyFieldName, orderAscending);
            }
            return Order(list, orderbyFieldName, orderAscending);
        }

        private static List<TItem> Order<TItem>(List<TItem> list, string propertyName, bool ascending)
        {
            PropertyInfo property = typeof(TItem).GetProperty(propertyName.Trim(), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (property == null) return list;
            return ascending ? list.OrderBy(i => property.GetValue(i)).ToList() : list.OrderByDescending(i => property.GetValue(i)).ToList();
        }

        private static TChild ToChild<T, TChild>(T item) where T : TChild where TChild : new()
        {
            var child = new TChild();
            foreach (PropertyInfo property in typeof(TChild).GetProperties().Where(p => p.CanRead && p.CanWrite))
            {
                property.SetValue(child, property.GetValue(item));
            }
            return child;
        }
    }
}
