/*
 * Serves menu styles to a paged, sorted list binding in the same way as the pattern source, but
 * keyed on StyleAlias. GetItems builds sort criteria from a sort expression and fetches one page
 * through Style.ListMenuStyle. CountItems calls it with null sorts and zero row arguments and
 * counts what comes back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DrataVia.Data.DataMapping;
using DrataVia.Menus;

namespace DrataVia.ValdaRex.Management.ObjectDataSources
{
    public class MenuStyle
    {
        public MenuStyle()
        {
        }
        
        public IList GetItems(string Column, int MaximumRows, int StartRowIndex)
        {
            string column;
            bool Ascending = true;
            
            if (Column.LastIndexOf(".") != -1)
            {
                Column = Column.Substring(Column.LastIndexOf(".") + 1);
            }
            
            // A space separates column from direction, so "Alias DESC" gives column "Alias" sorted
            // descending. An empty expression has no space and falls through to the StyleAlias
            // default below.
            if (Column.LastIndexOf(" ") != -1)
            {
                string[] c = Column.Split(' ');
                column = c[0];
                if (c[1] == "DESC")
                {
                    Ascending = false;
                }
            }
            else
            {
                column = Column;
            }
            
            if (column == "")
            {
                column = "StyleAlias";
            }
            
            List<Data.ISortCriteria> Sorts = new List<Data.ISortCriteria>();
            Sorts.Add(Expressions.CreateSortCriteria(column, Ascending));
            // StyleAlias breaks ties in ascending order unless it is already the primary sort.
            if (column != "StyleAlias")
            {
                Sorts.Add(Expressions.CreateSortCriteria("StyleAlias", true));
            }

            return Style.ListMenuStyle(Sorts, null, MaximumRows, StartRowIndex);
        }
        
        public int CountItems()
        {
            return Style.ListMenuStyle(null, null, 0, 0).Count;
        }
    }
}
