/*
 * Serves menu patterns to a paged, sorted list binding. GetItems turns a sort expression into sort
 * criteria and fetches one page through Style.Patterns.ListMenuPattern. CountItems calls the same
 * method with null sorts and zero row arguments and returns the size of the result.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DrataVia.Data.DataMapping;
using DrataVia.Menus;

namespace DrataVia.ValdaRex.Management.ObjectDataSources
{
    public class MenuPattern
    {
        public MenuPattern()
        {
        }

        public IList GetItems(string Column, int MaximumRows, int StartRowIndex)
        {
            string column;
            bool Ascending = true;
            
            // Keeps only the text after the last dot, so "Pattern.Title DESC" becomes "Title
            // DESC".
            if (Column.LastIndexOf(".") != -1)
            {
                Column = Column.Substring(Column.LastIndexOf(".") + 1);
            }
            
            if (Column.LastIndexOf(" ") != -1)
            {
                string[] c = Column.Split(' ');
                column = c[0];
                // Only the exact token DESC reverses the order; "desc" or any other word leaves it
                // ascending.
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
                column = "Name";
            }
            
            List<Data.ISortCriteria> Sorts = new List<Data.ISortCriteria>();
            Sorts.Add(Expressions.CreateSortCriteria(column, Ascending));
            // Rows that tie on the chosen column are then ordered by Name; this is skipped when
            // Name is already the key.
            if (column != "Name")
            {
                Sorts.Add(Expressions.CreateSortCriteria("Name", true));
            }

            return Style.Patterns.ListMenuPattern(Sorts, null, MaximumRows, StartRowIndex);
        }

        public int CountItems()
        {
            return Style.Patterns.ListMenuPattern(null, null, 0, 0).Count;
        }
    }
}
