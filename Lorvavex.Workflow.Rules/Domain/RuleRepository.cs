/*
 * Stores and looks up versioned rule repository records through the data mapper's DBContext, where
 * records that share a FamilyIdentifier are successive versions of one repository. A record with a
 * PublishDate counts as published, and one without it is a draft. GetCurrentActive returns the
 * highest published version. GetCurrentEdit returns the family's latest draft, or, if the latest
 * version is already published, calls GetNewVersion to save a copy of it as a new draft. List
 * returns records for an area with each family's versions grouped together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Lorvavex.Workflow;
using DrataVia.DataMapper;

namespace Lorvavex.Workflow.Rules.Managers
{
    internal class RuleRepository
    {

        /// <summary>
        /// Looks up a single record by its numeric Id.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository Get(int id)
        {
            return DrataVia.DataMapper.DBContext.GetItem<Lorvavex.Workflow.Rules.Objects.RuleRepository>(id);
        }

        /// <summary>
        /// Returns null when the family has no published version.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository GetCurrentActive(string familyidentifier)
        {
            var filter1 = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FamilyIdentifier", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, familyidentifier));
            // "Active" here means the highest version whose PublishDate is set, so an unpublished
            // draft is never current.
            var filter2 = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("PublishDate", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.NotNull, null));
            filter1.AndFilter.Add(filter2);
            // Sorting Version descending and taking the first match gives the highest published
            // version, so versions 1 to 3 published and 4 as a draft yields 3.
            return DrataVia.DataMapper.DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(DrataVia.DataMapper.Sort.CreateSortList("Version", false), filter1).FirstOrDefault();
        }

        /// <summary>
        /// Throws if the family has no records at all, and never returns a published record.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository GetCurrentEdit(string familyidentifier)
        {
            // Takes the family's highest version whether it is published or not.
            var retValue = DrataVia.DataMapper.DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(DrataVia.DataMapper.Sort.CreateSortList("Version", false), DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FamilyIdentifier", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, familyidentifier))).FirstOrDefault() as Lorvavex.Workflow.Rules.Objects.RuleRepository;
            if ((retValue == null))
            {
                throw new Exception("The rules repository [" + familyidentifier + "] was not found!");
            }
            // If the latest version is published, editing it in place would change live rules, so
            // a new draft version is created and returned.
            if (retValue.PublishDate != null)
            {
                return GetNewVersion(retValue.Identifier);
            }
            else
            {
                return retValue;
            }
        }

        /// <summary>
        /// When checkarea is false, areaId is ignored and any record of the family in any area
        /// counts.
        /// </summary>
        public bool FamilyExists(string familyIdentifier, int areaId, bool checkarea)
        {
            var filter1 = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FamilyIdentifier", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, familyIdentifier));

            if (checkarea)
            {
                filter1.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AreaId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, areaId)));
            }
            return DrataVia.DataMapper.DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(null, filter1).FirstOrDefault() != null;
        }

        /// <summary>
        /// Copies the family's highest version into a new stored draft one version higher, even
        /// when that version is itself an unpublished draft.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository GetNewEdit(string familyIdentifier)
        {
            var retValue = DrataVia.DataMapper.DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(DrataVia.DataMapper.Sort.CreateSortList("Version", false), DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FamilyIdentifier", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, familyIdentifier))).FirstOrDefault() as Lorvavex.Workflow.Rules.Objects.RuleRepository;
            // The copy gets a zero Id and a new GUID Identifier, and its publish fields are
            // cleared, so it is added as a separate draft record instead of replacing the one it
            // was read from.
            retValue.Id = 0;
            retValue.Identifier = System.Guid.NewGuid().ToString();
            retValue.Version = retValue.Version + 1;
            retValue.PublishDate = null;
            retValue.Publisher = 0;

            DBContext.AddItem(ref retValue);
            return retValue;
        }

        /// <summary>
        /// Copies the record with the given Identifier into a new draft and throws if no record has
        /// that Identifier.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository GetNewVersion(string repIdentifier)
        {
            var retValue = this.Find("Identifier", repIdentifier);
            if (retValue == null)
            {
                throw new Exception("The rules repository [" + repIdentifier + "] was not found!");
            }
            retValue.Id = 0;
            retValue.Identifier = System.Guid.NewGuid().ToString();
            // The new number comes from the family's highest version, not from the copied record,
            // so copying version 2 when the family already reaches version 5 gives version 6.
            var curVersion = DrataVia.DataMapper.DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(DrataVia.DataMapper.Sort.CreateSortList("Version", false), DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FamilyIdentifier", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, retValue.FamilyIdentifier))).FirstOrDefault() as Lorvavex.Workflow.Rules.Objects.RuleRepository;

            retValue.Version = curVersion.Version + 1;
            retValue.PublishDate = null;
            retValue.Publisher = 0;

            DBContext.AddItem(ref retValue);
            return retValue;
        }

        /// <summary>
        /// The match is unsorted, so when several records have the property value, the one returned
        /// depends on the order the store gives.
        /// </summary>
        public Lorvavex.Workflow.Rules.Objects.RuleRepository Find(string propertyName, object propertyValue)
        {
            return DBContext.ListItems<Lorvavex.Workflow.Rules.Objects.RuleRepository>(null, DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter(propertyName, DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, propertyValue))).FirstOrDefault() as Lorvavex.Workflow.Rules.Objects.RuleRepository;
        }

        /// <summary>
        /// An unknown id does nothing instead of throwing.
        /// </summary>
        public void Delete(int id)
        {
            var item = this.Get(id) as Lorvavex.Workflow.Rules.Objects.RuleRepository;
            if ((item != null))
            {
                DBContext.DeleteItem(item);
            }
        }

        public Lorvavex.Workflow.Rules.Objects.RuleRepository CreateNew(Lorvavex.Workflow.Rules.Objects.RuleRepository itemInfo)
        {
            DBContext.AddItem(ref itemInfo);
            return itemInfo;
        }

        public void Update(Lorvavex.Workflow.Rules.Objects.RuleRepository itemInfo)
        {
            DBContext.UpdateItem(itemInfo);
        }

        /// <summary>
        /// The results are ordered by the given field, or by Name ascending if none is given, and
        /// then by Version descending.
        /// </summary>
        public IEnumerable<Lorvavex.Workflow.Rules.Objects.RuleRepository> List(int areaId, string orderbyFieldName, bool orderAscending, bool includeGlobal)
        {
            List<DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria> tempOrder;
            if (!string.IsNullOrWhiteSpace(orderbyFieldName))
            {
                tempOrder = DrataVia.DataMapper.Sort.CreateSortList(orderbyFieldName, orderAscending);
            }
            else
            {
                tempOrder = DrataVia.DataMapper.Sort.CreateSortList("Name", true);
            }
            tempOrder.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("Version", false));

            var tempFilter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AreaId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, areaId));
            // The OR condition for the global area is added only when the requested area is not
            // already the global one.
            if (includeGlobal && areaId != Tools.GlobalAreaId())
            {
                tempFilter.OrFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AreaId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, Tools.GlobalAreaId())));
            }

            var rData = DBContext.ListItems <Lorvavex.Workflow.Rules.Objects.RuleRepository>(tempOrder, tempFilter, null, 0, 0, null, true, default(DrataVia.Library.CacheManagement.CacheType)) as IEnumerable<Lorvavex.Workflow.Rules.Objects.RuleRepository>;
            List<Lorvavex.Workflow.Rules.Objects.RuleRepository> retValue = new List<Lorvavex.Workflow.Rules.Objects.RuleRepository>();
            if (rData != null && rData.Any())
            {
                // These are the families still waiting to be emitted, compared in lower case.
                var families = rData.Select(f => f.FamilyIdentifier.ToLower()).Distinct().ToList();
                foreach (var rep in rData)
                {
                    // The first record reached for a family is added, followed by that family's
                    // other versions, highest first. The family is then removed, so its later rows
                    // are skipped. For example, if a PublishDate sort returns A v1, B v1, A v3, A
                    // v2, the output is A v1, A v3, A v2, B v1.
                    if (families.Contains(rep.FamilyIdentifier.ToLower()))
                    {
                        retValue.Add(rep);
                        var list = rData.Where(f => f.FamilyIdentifier.Equals(rep.FamilyIdentifier, StringComparison.CurrentCultureIgnoreCase) && f.Id != rep.Id).OrderByDescending(f => f.Version);
                        if (list != null && list.Any())
                        {
                            retValue.AddRange(list);
                        }
                        families.Remove(rep.FamilyIdentifier.ToLower());
                    }
                }
            }
            return retValue;
        }
    }
}
