/*
 * Reads and writes option data kept as Revit extensible storage entities on elements. Text note
 * options and global parameter options are read one element at a time into an option object that
 * holds a list of conditions, and the list methods keep only options that have at least one
 * condition. Batch property options are a list of entities stored on the project information
 * element, and each becomes a BatchPropertyOpt with property conditions and filters. Each save
 * method runs in its own transaction, deletes any entity of its schema already on the element, and
 * may write a fresh one. Save failures are caught and reported through ErrorMsg rather than
 * thrown.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        #region    Text Options
        /// <summary>
        /// Collects text notes from the whole document, or only from view v when one is given, and
        /// keeps those that carry a text option entity. Each kept note is turned into a TextOpt by
        /// GetTextOption. Notes whose stored condition list is empty are dropped, so an entity
        /// holding no conditions counts the same as no entity.
        /// </summary>
        public static List<TextOpt> GetTextOptions(Document doc, List<Element> elems = null, View v = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTextOptions)}");
            SchemaDto schema = SchemaProvider.TextOptionSchema();

            List<TextOpt> opts = new List<TextOpt>();
            // Passing the view id limits the collector to elements visible in that view.
            FilteredElementCollector fec = v == null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);
            fec.OfCategory(BuiltInCategory.OST_TextNotes);
            // The anonymous pair lets the entity check run through a DAO while the loop still
            // receives the plain Element.
            foreach (Element elem in fec.Select(elem => new { elem, dao = ElementDaoFactory.Create(elem) }).Where(a => a.dao.HasEntity(schema)).Select(a => a.elem))
            {
                // An empty or null elems list keeps every note found. Otherwise a note is kept
                // only if it is one of the elements in elems.
                if (!(elems != null && elems.Count >= 1) || elems.Where(e => e.Id == elem.Id).ToList().Count > 0)
                {
                    TextOpt otp = GetTextOption(doc, elem);
                    if (otp.Conditions.Count > 0)
                    {
                        opts.Add(otp);
                    }
                }
            }
            return opts;
        }
        /// <summary>
        /// Builds a TextOpt for one element. When the element has a valid entity of the text option
        /// schema, each stored condition sub-entity is mapped field by field onto a TextOptCond, in
        /// stored order. When it has none, the TextOpt is returned with Conditions as its
        /// constructor left them.
        /// </summary>
        public static TextOpt GetTextOption(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTextOption)}");
            SchemaDto schema = SchemaProvider.TextOptionSchema();

            TextOpt opt = new TextOpt(elem);
            IElementDao dao = ElementDaoFactory.Create(elem);

            if (dao.GetEntity(schema).IsValid())
            {
                // The Entity for this schema exists
                IEntityDao ent = dao.GetEntity(schema);

                // Get the parameter conditions
                opt.Conditions = new ObservableCollection<TextOptCond>();
                foreach (Entity e in ent.Get<IList<Entity>>("Conditions"))
                {
                    // Each condition is created with opt as its owner before it is added to
                    // opt.Conditions.
                    TextOptCond cond = new TextOptCond(opt, "")
                    {
                        Rule = e.Get<string>("Rule"),
                        Prefix = e.Get<string>("Prefix"),
                        Text = e.Get<string>("Text"),
                        Suffix = e.Get<string>("Suffix"),
                        ReplaceText = e.Get<bool>("ReplaceText"),
                    };
                    opt.Conditions.Add(cond);
                }
            }
            return opt;
        }
        #endregion //  Text Options
        #region    Global Parameter Options
        /// <summary>
        /// Walks the global parameters in the order GetGlobalParametersOrdered returns them, so the
        /// result keeps that order. Parameters with no stored conditions are left out.
        /// </summary>
        public static List<GlobalParameterOpt> GetGlobalParameterOptions(Document doc)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetGlobalParameterOptions)}");
            List<GlobalParameterOpt> opts = new List<GlobalParameterOpt>();

            foreach (ElementId id in GlobalParametersManager.GetGlobalParametersOrdered(doc))
            {
                GlobalParameterOpt opt = GetGlobalParameterOption(doc, doc.GetElement(id));
                if (opt.Conditions.Count > 0)
                {
                    opts.Add(opt);
                }
            }
            return opts;
        }
        /// <summary>
        /// Reads the global parameter option entity for one element. Unlike GetTextOption,
        /// conditions are appended to the collection the GlobalParameterOpt constructor created
        /// rather than to a new one. The stored field "ValueAsString" is read into OptValue.
        /// </summary>
        public static GlobalParameterOpt GetGlobalParameterOption(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetGlobalParameterOption)}");
            SchemaDto schema = SchemaProvider.GlobalParameterOptionSchema();

            GlobalParameterOpt opt = new GlobalParameterOpt(elem);
            IElementDao dao = ElementDaoFactory.Create(elem);

            if (dao.GetEntity(schema).IsValid())
            {
                // The Entity for this schema exists
                IEntityDao ent = dao.GetEntity(schema);

                // Get the parameter conditions
                foreach (Entity e in ent.Get<IList<Entity>>("Conditions"))
                {
                    GlobalParameterOptCond cond = new GlobalParameterOptCond(opt, "")
                    {
                        Rule = e.Get<string>("Rule"),
                        OptValue = e.Get<string>("ValueAsString"),
                    };
                    opt.Conditions.Add(cond);
                }
            }
            return opt;
        }
        #endregion //  Global Parameter Options
        #region    Automatic Parameter Options
        /// <summary>
        /// All batch property options live in one "Options" list on the first project information
        /// element. Each sub-entity is converted by the Entity overload of GetBatchPropertyOption,
        /// keeping stored order. With no valid entity the list comes back empty.
        /// </summary>
        public static List<BatchPropertyOpt> GetBatchPropertyOptions(Document doc)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOptions)}");
            List<BatchPropertyOpt> ret = new List<BatchPropertyOpt>();
            SchemaDto schema = SchemaProvider.BatchPropertyOptionsSchema();

            FilteredElementCollector fec = new FilteredElementCollector(doc);
            fec.OfCategory(BuiltInCategory.OST_ProjectInformation);

            // ElementAtOrDefault(0) gives the first project information element, or null when the
            // collector finds none.
            Element elem = fec.ElementAtOrDefault(0);
            IElementDao dao = ElementDaoFactory.Create(elem);
            IEntityDao ent = dao.GetEntity(schema);

            if (ent.IsValid())
            {
                foreach (Entity e in ent.Get<IList<Entity>>("Options"))
                {
                    ret.Add(GetBatchPropertyOption(doc, e));
                }
            }
            return ret;
        }
        /// <summary>
        /// Scans the same "Options" list as GetBatchPropertyOptions and converts the first entry
        /// whose stored GUID equals _guid. It returns null when no entry matches or when the
        /// project information element has no valid entity.
        /// </summary>
        public static BatchPropertyOpt GetBatchPropertyOption(Document doc, Guid _guid)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOption)}");
            SchemaDto schema = SchemaProvider.BatchPropertyOptionsSchema();

            FilteredElementCollector fec = new FilteredElementCollector(doc);
            fec.OfCategory(BuiltInCategory.OST_ProjectInformation);

            Element elem = fec.ElementAtOrDefault(0);
            IElementDao dao = ElementDaoFactory.Create(elem);
            IEntityDao ent = dao.GetEntity(schema);

            if (ent.IsValid())
            {
                foreach (Entity e in ent.Get<IList<Entity>>("Options"))
                {
                    if (e.Get<Guid>("GUID") == _guid)
                    {
                        return GetBatchPropertyOption(doc, e);
                    }
                }
            }
            return null;

        }
        /// <summary>
        /// Turns one stored batch option entity into a BatchPropertyOpt. Header fields are copied
        /// first, then the property conditions, then the filters with their conditions.
        /// </summary>
        public static BatchPropertyOpt GetBatchPropertyOption(Document doc, Entity entBatchPropertyOpt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOption)}");
            BatchPropertyOpt ret = new BatchPropertyOpt();
            ret.Id = entBatchPropertyOpt.Get<Guid>("GUID");
            ret.Name = entBatchPropertyOpt.Get<string>("Name");
            ret.CategoryId = entBatchPropertyOpt.Get<ElementId>("Category");
            ret.IsDisabled = entBatchPropertyOpt.Get<bool>("IsDisabled");

            // The PropertyOpt gets the first non-type element of the stored category as its
            // element. If that category has no instances, Elem keeps whatever the constructor set
            // from the null argument.
            PropertyOpt propOpt = new PropertyOpt(null);
            List<Element> _elems = new FilteredElementCollector(doc).OfCategoryId(ret.CategoryId).WhereElementIsNotElementType().ToElements().ToList();
            if (_elems.Count > 0)
            {
                propOpt.Elem = _elems[0];
            }

            // Property conditions are loaded only when the nested "PropertyOption" entity is
            // valid. Otherwise Conditions stay as the PropertyOpt constructor made them.
            if (entBatchPropertyOpt.Get<Entity>("PropertyOption").IsValid())
            {
                Entity _propOptent = entBatchPropertyOpt.Get<Entity>("PropertyOption");
                propOpt.Conditions = new ObservableCollection<PropertyOptCond>();
                foreach (Entity e in _propOptent.Get<IList<Entity>>("Conditions"))
                {
                    PropertyOptCond cond = new PropertyOptCond(propOpt, "");
                    cond.Rule = e.Get<string>("Rule");
                    cond.ParameterId = e.Get<ElementId>("ParameterId");
                    // SavePropertyOption writes InvalidElementId where a condition held null, so
                    // that value is turned back into null here. The ElementId field below gets the
                    // same treatment.
                    if (cond.ParameterId == ElementId.InvalidElementId)
                    {
                        cond.ParameterId = null;
                    }
                    cond.ElementId = e.Get<ElementId>("AsElementId");
                    if (cond.ElementId == ElementId.InvalidElementId)
                    {
                        cond.ElementId = null;
                    }
                    cond.OptValue = e.Get<string>("AsString");
                    // The loaded value is recorded as the initial value unless InitialOptValue
                    // already holds text.
                    if (string.IsNullOrEmpty(cond.InitialOptValue))
                    {
                        cond.InitialOptValue = cond.OptValue;
                    }
                    propOpt.Conditions.Add(cond);
                }
            }
            ret.PropertyOpt = propOpt;

            #region Filters
            List<BatchPropertyOptFilter> filters = new List<BatchPropertyOptFilter>();
            IList<Entity> _filters = entBatchPropertyOpt.Get<IList<Entity>>("Filters");
            // When the stored "Filters" list is null, Filters still ends up as an empty
            // collection.
            if (_filters != null)
            {
                foreach (Entity f in _filters)
                {
                    BatchPropertyOptFilter filter = new BatchPropertyOptFilter(ret);
                    // The filter's conditions are built while IsLoading is true. The flag is
                    // cleared only after the filter has been added to the list.
                    filter.IsLoading = true;
                    filter.Conditions = new ObservableCollection<BatchPropertyOptFilterCond>();
                    
                    IList<Entity> _filts = f.Get<IList<Entity>>("Conditions");
                    foreach (Entity e in _filts)
                    {
                        BatchPropertyOptFilterCond cond = new BatchPropertyOptFilterCond(filter);
                        cond.ParameterId = e.Get<ElementId>("ParameterId");
                        cond.IsEqual = e.Get<bool>("IsEqual");
                        // As with property conditions, an InvalidElementId read from storage
                        // becomes null for both ParameterId and ElementId.
                        if (cond.ParameterId == ElementId.InvalidElementId)
                        {
                            cond.ParameterId = null;
                        }
                        cond.ElementId = e.Get<ElementId>("AsElementId");
                        if (cond.ElementId == ElementId.InvalidElementId)
                        {
                            cond.ElementId = null;
                        }
                        cond.OptValue = e.Get<string>("AsString");
                        if (string.IsNullOrEmpty(cond.InitialOptValue))
                        {
                            cond.InitialOptValue = cond.OptValue;
                        }
                        filter.Conditions.Add(cond);
                    }
                    filters.Add(filter);
                    filter.IsLoading = false;
                }
            }
            // The filters are wrapped in a new observable collection, keeping their stored order.
            ret.Filters = new ObservableCollection<BatchPropertyOptFilter>(filters);
            #endregion //Filters
            return ret;
        }
        #endregion //  Automatic Parameter Options
        #region    Save Options
        /// <summary>
        /// Replaces the object option on opt.Elem. The old entity is always deleted, and a new one
        /// is written only when Rule is non-empty, so an empty Rule clears the option. Example: a
        /// Rule of " a " is stored as "a", while a Rule of "" leaves the element with no entity.
        /// </summary>
        public static void SaveObjectOption(Document doc, ObjectOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveObjectOption)}");
            try
            {
                // If an exception occurs before Commit, disposing the started transaction at the
                // end of the using block rolls it back, so the deletion is not kept either.
                using (Transaction t = new Transaction(doc, "Save Object Option"))
                {
                    t.Start();

                    SchemaDto schema = SchemaProvider.ObjectOptionSchema();

                    IElementDao dao = ElementDaoFactory.Create(opt.Elem);

                    if (dao.GetEntity(schema).IsValid())
                    {
                        dao.DeleteEntity(schema);
                    }

                    if (!string.IsNullOrEmpty(opt.Rule))
                    {
                        IEntityDao ent = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                        ent.Set("Rule", opt.Rule.Trim());
                        dao.SetEntity(ent);
                    }

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                // ErrorMsg is set only on failure and keeps the value passed in when the save
                // succeeds.
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError(nameof(SaveObjectOption), ex);
            }
        }
        /// <summary>
        /// Replaces the property option on opt.Elem. A new entity is written only when there is at
        /// least one condition and the first one has a non-empty Rule. Otherwise the existing
        /// option is simply removed.
        /// </summary>
        public static void SavePropertyOption(Document doc, PropertyOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SavePropertyOption)}");
            try
            {
                using (Transaction t = new Transaction(doc, "Save Property Option"))
                {
                    t.Start();

            SchemaDto schema = SchemaProvider.PropertyOptionSchema();
            SchemaDto schemaCond = SchemaProvider.PropertyOptionConditionSchema();

            IElementDao dao = ElementDaoFactory.Create(opt.Elem);

            if (dao.GetEntity(schema).IsValid())
            {
                dao.DeleteEntity(schema);
            }

            if (opt.Conditions.Count > 0 && !String.IsNullOrEmpty(opt.Conditions[0].Rule))
            {
                List<Entity> conds = new List<Entity>();
                foreach (PropertyOptCond cond in opt.Conditions)
                {
                    IEntityDao condEnt = EntityDao.EntityDaoFactory.CreateFromSchema(schemaCond);
                    condEnt.Set("Rule", cond.Rule.Trim());
                    condEnt.Set("ParameterId", cond.ParameterId ?? ElementId.InvalidElementId);
                    // The continue comes before the entity is added to conds, so a condition with
                    // no parameter is not saved at all, even though Rule and ParameterId were
                    // already set on its entity.
                    if (cond.ParameterId == null)
                    {
                        continue;
                    }
                    // Negative ids are built-in parameters. Other ids are looked up through their
                    // parameter element's definition.
                    Parameter param = cond.ParameterId.Value < 0
                        ? opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value)
                        : (doc.GetElement(cond.ParameterId) is ParameterElement pe ? opt.Elem.get_Parameter(pe.GetDefinition()) : null);
                    // The element's own parameter decides which field is written. An ElementId
                    // storage type stores ElementId and any other type stores OptValue as text.
                    // When the parameter cannot be resolved on the element, the choice falls back
                    // to whether cond.ElementId is set. Example: a resolved Double parameter
                    // stores OptValue in "AsString", while an unresolved parameter with ElementId
                    // set stores it in "AsElementId".
                    if (param != null ? param.StorageType == StorageType.ElementId : cond.ElementId != null)
                    {
                        condEnt.Set("AsElementId", cond.ElementId ?? ElementId.InvalidElementId);
                    }
                    else
                    {
                        condEnt.Set("AsString", cond.OptValue);
                    }
                    // The condition entity is unwrapped from its DAO and copied into a new Entity
                    // before it goes into the list stored on the parent.
                    Entity ce = (Entity)condEnt.WrappedObject;
                    conds.Add(new Entity(ce));
                }
                IEntityDao ent = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                ent.Set<IList<Entity>>("Conditions", conds);
                dao.SetEntity(ent);
            }
           
            t.Commit();

                }
            }
            catch (Exception ex)
            {
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError(nameof(SavePropertyOption), ex);
            }
        }
        /// <summary>
        /// Replaces the text option on opt.Elem. Unlike the property save, a new entity is always
        /// written, even when Conditions is empty. GetTextOptions then skips a note like that
        /// because it has no conditions.
        /// </summary>
        public static void SaveTextOption(Document doc, TextOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTextOption)}");
            try
            {
                using (Transaction t = new Transaction(doc, "Save Text Option"))
                {
                    t.Start();

                    SchemaDto schema = SchemaProvider.TextOptionSchema();
                    SchemaDto schemaCond = SchemaProvider.TextOptionConditionSchema();

                    IElementDao dao = ElementDaoFactory.Create(opt.Elem);

                    if (dao.GetEntity(schema).IsValid())
                    {
                        dao.DeleteEntity(schema);
                    }

                    List<Entity> conds = new List<Entity>();
                    // Every condition is saved with its rule trimmed. Prefix, Text, Suffix and
                    // ReplaceText are stored exactly as they are.
                    foreach (TextOptCond cond in opt.Conditions)
                    {
                        IEntityDao condEnt = EntityDao.EntityDaoFactory.CreateFromSchema(schemaCond);
                        condEnt.Set("Rule", cond.Rule.Trim());
                        condEnt.Set("Prefix", cond.Prefix);
                        condEnt.Set("Text", cond.Text);
                        condEnt.Set("Suffix", cond.Suffix);
                        condEnt.Set("ReplaceText", cond.ReplaceText);

                        Entity ce = (Entity)condEnt.WrappedObject;
                        conds.Add(new Entity(ce));
                    }
                    IEntityDao ent = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                    ent.Set<IList<Entity>>("Conditions", conds);
                    dao.SetEntity(ent);

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                // As in the other saves, the exception message is prefixed with "**ERROR**: " for
                // the caller, and the exception itself is logged.
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError(nameof(SaveTextOption), ex);
            }
        }
        #endregion //  Save Options
    }
}
