/*
 * Data access for policy repository records through DBContext. Records sharing a FamilyIdentifier
 * are versions of one repository: each has its own Identifier GUID and a Version number, and a
 * null PublishDate marks an editable draft while a set one marks a published version. The methods
 * find the latest or latest published version of a family, and insert new drafts copied from the
 * latest version or from a given one. Listing by area keeps every version of a family together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DrataVia.DataMapper;
using DrataVia.DataMapper.DMPAttributes;
using DrataVia.DataMapper.DMPAttributes.Interfaces;
using Lorvavex.Workflow.Rules.Objects;
using DMObjects = Lorvavex.Workflow.Rules.Objects.PolicyRepository;

namespace Lorvavex.Workflow.Rules.Managers
{
    internal class PolicyRepository
    {
        public DMObjects Get(int id)
        {
            return DBContext.GetItem<DMObjects>(id);
        }

        public DMObjects GetCurrentActive(string familyidentifier)
        {
            //Gets a policyRepository by family identifier, where the filter is live (PublishDate not null)  

            FilterItem filter = Filter.CreateFilter(Expressions.CreateFilter("FamilyIdentifier", IListFilter.CompareType.Equal, familyidentifier));
            // Only published versions qualify. With Version sorted descending, the first row is
            // the highest published version, or null if none exists.
            filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("PublishDate", IListFilter.CompareType.IsNot, null)));

            return DBContext.ListItems<Objects.PolicyRepository>(
                    Sort.CreateSortList("Version", false), filter).FirstOrDefault();
        }

        /// <summary>
        /// Returns the highest version if it is still a draft. If that version is published, a new
        /// draft is inserted via GetNewVersion, so this read can write a record.
        /// </summary>
        public DMObjects GetCurrentEdit(string familyidentifier)
        {
            //Gets a policyRepository by family identifier, where the filter is last registred (can be edition or live)
            var item = DBContext.ListItems<Objects.PolicyRepository>(Sort.CreateSortList("Version", false),
                Filter.CreateFilter(Expressions.CreateFilter("FamilyIdentifier", IListFilter.CompareType.Equal, familyidentifier))).FirstOrDefault();

            if (item == null)
                throw new Exception("The policy repository [" + familyidentifier + "] was not found!");

            if (item.PublishDate == null)
                return item;

            return GetNewVersion(item.Identifier);
        }


        public bool FamilyExists(string familyIdentifier, int areaId, bool checkarea)
        {
            FilterItem filter = Filter.CreateFilter(Expressions.CreateFilter("FamilyIdentifier",
                IListFilter.CompareType.Equal, familyIdentifier));

            if (checkarea)
            {
                filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AreaId",
                IListFilter.CompareType.Equal, areaId)));
            }

            // With checkarea false, areaId is ignored and any record of the family counts.
            return DBContext.ListItems<DMObjects>(null, filter).FirstOrDefault() != null;
        }

        /// <summary>
        /// Copies the family's highest version into a new draft. For example, latest version 3
        /// becomes a new record with version 4, no publish date and publisher 0.
        /// </summary>
        public DMObjects GetNewEdit(string familyIdentifier)
        {
            var item = DBContext.ListItems<Objects.PolicyRepository>(Sort.CreateSortList("Version", false),
                Filter.CreateFilter(Expressions.CreateFilter("FamilyIdentifier", IListFilter.CompareType.Equal, familyIdentifier))).FirstOrDefault();

            #region SET VPROJETO

            // Clearing Id and issuing a new Identifier makes AddItem insert a separate row instead
            // of overwriting the source.
            item.Id = 0;
            item.Identifier = System.Guid.NewGuid().ToString();
            item.Version += 1;
            item.PublishDate = null;
            item.Publisher = 0;

            #endregion

            DBContext.AddItem<DMObjects>(ref item);

            return item;
        }

        public DMObjects GetNewVersion(string repIdentifier)
        {
            // The source may be any version, looked up by its Identifier GUID.
            var sourceItem = Find("Identifier", repIdentifier);

            if (sourceItem == null)
                throw new Exception("The policy repository [" + repIdentifier + "] was not found!");

            sourceItem.Id = 0;
            sourceItem.Identifier = System.Guid.NewGuid().ToString();

            DMObjects existingItem = DBContext.ListItems<Objects.PolicyRepository>(Sort.CreateSortList("Version", false),
                Filter.CreateFilter(Expressions.CreateFilter("FamilyIdentifier", IListFilter.CompareType.Equal, sourceItem.FamilyIdentifier))).FirstOrDefault();

            // The new number follows the family's highest version, not the source's. Copying
            // version 2 in a family whose latest is 5 gives version 6.
            sourceItem.Version = existingItem.Version + 1;
            sourceItem.PublishDate = null;
            sourceItem.Publisher = 0;

            DBContext.AddItem<DMObjects>(ref sourceItem);

            return sourceItem;
        }

        /// <summary>
        /// Returns the first record whose named property equals the value, or null; no sort is
        /// applied, so with several matches the pick depends on the query.
        /// </summary>
        public DMObjects Find(string propertyName, object propertyValue)
        {
            return DBContext.ListItems<DMObjects>(null, 
                Filter.CreateFilter(Expressions.CreateFilter(propertyName, 
                IListFilter.CompareType.Equal, propertyValue))).FirstOrDefault();
        }

        public void Delete(int id)
        {
            var item = this.Get(id);

            // An unknown id is ignored without error.
            if (item != null)
                DBContext.DeleteItem<DMObjects>(item);
        }

        public DMObjects CreateNew(DMObjects itemInfo)
        {
            DBContext.AddItem<DMObjects>(ref itemInfo);
            return itemInfo;
        }

        public void Update(DMObjects itemInfo)
        {
            DBContext.UpdateItem<DMObjects>(itemInfo);
        }

        /// <summary>
        /// Sorts by the given field, or by Name ascending when none is given, then by Version
        /// descending. Records from the global area are included with an OR unless areaId already
        /// is the global area.
        /// </summary>
        public IEnumerable<DMObjects> List(int areaId, string orderbyFieldName, bool orderAscending, bool includeGlobal)
        {
            List<ISortCriteria> sortList;

            if (!string.IsNullOrWhiteSpace(orderbyFieldName))
                sortList = Sort.CreateSortList(orderbyFieldName, orderAscending);
            else
                sortList = Sort.CreateSortList("Name", true);

            sortList.Add(Sort.CreateSortCriteria("Version", false));

            FilterItem filter = Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equal, areaId));

            if (includeGlobal && areaId != Tools.GlobalAreaId())
            {
                filter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AreaId",
                IListFilter.CompareType.Equal, Tools.GlobalAreaId())));
            }

            //Prepare sort and filter acordling to parameters (not using pagination, because here I need to do a group by)!
            var items =  DBContext.ListItems<DMObjects>(sortList, filter, null, 0, 0, null, true, default(DrataVia.Library.CacheManagement.CacheType));
            List<DMObjects> retValue = new List<DMObjects>();

            if (items != null && items.Any())
            {
                // Family keys are lower-cased, so families differing only in case are grouped
                // together.
                var families = items.Select(f => f.FamilyIdentifier.ToLower()).Distinct().ToList();

                // The first time a family appears in sort order, that row and all its other
                // versions are appended together. The family is then removed from the pending
                // list, so later rows of the same family add nothing. Each family's versions
                // therefore end up contiguous, positioned where the family first appears.
                foreach (var item in items)
                {
                    //find the first active or edit version 
                    if (families.Contains(item.FamilyIdentifier.ToLower()))
                    {
                        //found family
                        retValue.Add(item);

                        //Add other versions of the same family
                        var others = items.Where(f => f.FamilyIdentifier.Equals(item.FamilyIdentifier, StringComparison.CurrentCultureIgnoreCase) && f.Id != item.Id);

                        if (others != null && others.Any())
                            retValue.AddRange(others);

                        families.Remove(item.FamilyIdentifier.ToLower());
                    }
                }
            }


            return retValue;
        }

        public IEnumerable<DMObjects> ListPublished(int areaId)
        {
            List<ISortCriteria> sortList;

            sortList = Sort.CreateSortList("Name", true);

            sortList.Add(Sort.CreateSortCriteria("Version", false));

            // Matches the given area or -1 through an IN filter on the ";"-separated list,
            // restricted to published versions.
            FilterItem filter = Filter.CreateFilter(Expressions.CreateInFilter("AreaId", string.Format("{0};{1}", areaId, -1), ";", false));

            filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("PublishDate", IListFilter.CompareType.IsNot, null)));

            return DBContext.ListItems<DMObjects>(sortList, filter);
        }

        /// <summary>
        /// Returns every version, draft or published, that references the given rules repository,
        /// sorted by name.
        /// </summary>
        public IEnumerable<DMObjects> ListbyRuleRep(int rulesRepositoryId)
        {
            return DBContext.ListItems<DMObjects>(
                Sort.CreateSortList("Name", true), Filter.CreateFilter(Expressions.CreateFilter(
                "RulesRepositoryId", IListFilter.CompareType.Equal, rulesRepositoryId)));
        }
    }
}
