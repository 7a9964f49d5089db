/*
 * Loads and saves option data kept in Revit extensible storage entities attached to elements:
 * conditions on text notes, conditions on global parameters, batch property options kept on the
 * project information element, and object and property options. Every loader follows the same
 * path. It gets a schema from SchemaProvider, wraps the element with ElementDaoFactory, checks
 * that the stored entity is valid, then copies each condition sub-entity into model objects field
 * by field. Every saver opens a Transaction, deletes any existing entity for its schema, may build
 * and set a new one, and commits. Failures are logged and reported through the ref ErrorMsg string
 * instead of being thrown.
 */
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Extensions.ExtensibleStorage;
using GarbeRen.DataIsolation.Factories;

namespace GarbeRen.Revit {

public static partial class OptionTools {

    // ----------------------------------------------------------------
    // ObjectOption functions
    // ----------------------------------------------------------------

    public static List<TextOpt> GetTextOptions(Document doc, List<Element> elems, View v = null)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTextOptions)}");

        // The schema is used here only as a filter, so notes that never had text options saved are
        // skipped before GetTextOption is called.
        var schema = SchemaProvider.TextOptionSchema();

        // List for columns into Object Options
        var retVal = new List<TextOpt>();
        var options = new List<TextOpt>();

        // if a view is supplied, only get Text objects from that view
        var collector =
            v is null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);

        // Each text note is wrapped in a DAO and kept only if it already holds a valid entity for
        // the text option schema.
        var elemTypes = collector.OfCategory( BuiltInCategory.OST_TextNotes )
            .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
            .Where(a => a.elemDao.GetEntity(schema).IsValid())
            .Select(a => a.elem);

        // When elems is null or empty, every stored text note passes. Otherwise only notes whose
        // Id appears in elems pass. For example, with elems holding only note A, note B is skipped
        // even if it carries options.
        foreach (var elem in elemTypes)
            if (!(elems is not null && elems.Count >= 1) || elems.Where(a => a.Id == elem.Id).ToList().Count > 0) {
                TextOpt opt = GetTextOption(doc, elem);
                // Notes with an empty stored condition list are dropped. This applies to a note
                // saved by SaveTextOption with no conditions, which still gets an entity.
                if (opt.Conditions.Count > 0)
                    options.Add(opt);
            }

        retVal = options;
        return retVal;

    }

    public static TextOpt GetTextOption(Document doc, Element elem)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTextOption)}");

        var schema = SchemaProvider.TextOptionSchema();

        // When no valid entity exists, the option is returned as the TextOpt constructor built it.
        TextOpt opt = new TextOpt(elem);

        var dao = ElementDaoFactory.Create(elem);
        if ( dao.GetEntity(schema).IsValid() ) {
            var entity = dao.GetEntity( schema );
            // The collection is replaced, so only the stored conditions end up on the option.
            opt.Conditions = new ObservableCollection<TextOptCond>();
            // get schema array
            foreach ( Entity condition in entity.Get<IList<Entity>>("Conditions") ) {
                // The field names read here match those written by SaveTextOption: Rule, Prefix,
                // Text, Suffix and ReplaceText.
                TextOptCond cond = new TextOptCond(opt, "");
                cond.Rule = condition.Get<string>("Rule");
                cond.Prefix = condition.Get<string>("Prefix");
                cond.Text = condition.Get<string>("Text");
                cond.Suffix = condition.Get<string>("Suffix");
                cond.ReplaceText = condition.Get<bool>("ReplaceText");
                opt.Conditions.Add(cond);
            }

        }

        return opt;

    }

    public static List<GlobalParameterOpt> GetGlobalParameterOptions(Document doc)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetGlobalParameterOptions)}");

        List<GlobalParameterOpt> options = new List<GlobalParameterOpt>();

        // The result keeps the order returned by GetGlobalParametersOrdered, minus parameters
        // without conditions.
        foreach ( ElementId gpId in GlobalParametersManager.GetGlobalParametersOrdered(doc) ) {
            GlobalParameterOpt opt = GetGlobalParameterOption(doc, doc.GetElement(gpId));
            if (opt.Conditions.Count > 0)
                options.Add(opt);
        }

        return options;

    }

    public static GlobalParameterOpt GetGlobalParameterOption(Document doc, Element elem)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetGlobalParameterOption)}");

        var schema = SchemaProvider.GlobalParameterOptionSchema();

        GlobalParameterOpt opt = new GlobalParameterOpt(elem);

        var dao = ElementDaoFactory.Create(elem);
        // Unlike GetTextOption, Conditions is not replaced here, so loaded conditions are appended
        // to whatever collection the constructor created.
        if ( dao.GetEntity(schema).IsValid() ) {
            var entity = dao.GetEntity(schema);
            // get schema array
            foreach ( Entity condition in entity.Get<IList<Entity>>("Conditions") ) {
                GlobalParameterOptCond cond = new GlobalParameterOptCond(opt, "");
                cond.Rule = condition.Get<string>("Rule");
                // The stored field is named ValueAsString but maps to OptValue.
                cond.OptValue = condition.Get<string>("ValueAsString");
                opt.Conditions.Add(cond);
            }

        }

        return opt;

    }


    public static List<BatchPropertyOpt> GetBatchPropertyOptions(Document doc)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOptions)}");

        List<BatchPropertyOpt> options = new List<BatchPropertyOpt>();

        var schema = SchemaProvider.BatchPropertyOptionsSchema();

        // the options are stored on the project information element
        var collector = new FilteredElementCollector(doc);
        // ElementAtOrDefault(0) takes the first project information element, or null when the
        // collector finds none.
        var elem = collector.OfCategory( BuiltInCategory.OST_ProjectInformation ).ElementAtOrDefault(0);

        var dao = ElementDaoFactory.Create(elem);
        var entity = dao.GetEntity(schema);
        if (entity.IsValid()) {
            // get schema array
            foreach ( Entity option in entity.Get<IList<Entity>>("Options") ) {
                // Every stored option is returned, disabled ones included. No filtering on
                // conditions happens here, unlike the text and global parameter lists.
                options.Add(GetBatchPropertyOption(doc, option));
            }

        }

        return options;

    }

    public static BatchPropertyOpt? GetBatchPropertyOption(Document doc, System.Guid _guid)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOption)}");

        var schema = SchemaProvider.BatchPropertyOptionsSchema();

        // the options are stored on the project information element
        var collector = new FilteredElementCollector(doc);
        var elem = collector.OfCategory( BuiltInCategory.OST_ProjectInformation ).ElementAtOrDefault(0);

        var dao = ElementDaoFactory.Create(elem);
        var entity = dao.GetEntity(schema);
        if (entity.IsValid()) {
            // get schema array
            foreach ( Entity option in entity.Get<IList<Entity>>("Options") ) {

                // This is a linear search through the stored options. The first option whose GUID
                // matches is built by the Entity overload. The method returns null when nothing
                // matches or the entity is not valid.
                if (option.Get<Guid>("GUID") == _guid)
                    return GetBatchPropertyOption(doc, option);

            }

        }

        return null;

    }

    public static BatchPropertyOpt? GetBatchPropertyOption(Document doc, Entity entBatchPropertyOpt)
    {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetBatchPropertyOption)}");

        // grab general options
        BatchPropertyOpt opt = new BatchPropertyOpt();
        // These header fields come straight from the stored option entity. CategoryId then drives
        // the element lookup below.
        opt.Id = entBatchPropertyOpt.Get<Guid>("GUID");
        opt.Name = entBatchPropertyOpt.Get<string>("Name");
        opt.CategoryId = entBatchPropertyOpt.Get<ElementId>("Category");
        opt.IsDisabled = entBatchPropertyOpt.Get<bool>("IsDisabled");

        // grab the Property options
        PropertyOpt propOpt = new PropertyOpt(null);
        // filter element from doc
        FilteredElementCollector collector = new FilteredElementCollector(doc);
        // propOpt.Elem gets the first instance (not a type) of the stored category. If the
        // category has no instances in the document, Elem stays null.
        List<Element> elements = collector.OfCategoryId(opt.CategoryId).WhereElementIsNotElementType().ToElements().ToList();
            if (elements.Count > 0)
                propOpt.Elem = elements[0];
        // The PropertyOption sub-entity is read only when valid. Otherwise propOpt keeps the
        // conditions its constructor gave it.
        if (entBatchPropertyOpt.Get<Entity>("PropertyOption").IsValid()) {
            var subEntity = entBatchPropertyOpt.Get<Entity>("PropertyOption");
            propOpt.Conditions = new ObservableCollection<PropertyOptCond>();
            // get schema array
            foreach ( Entity condition in subEntity.Get<IList<Entity>>("Conditions") ) {
                PropertyOptCond cond = new PropertyOptCond(propOpt, "");
                cond.Rule = condition.Get<string>("Rule");
                cond.ParameterId = condition.Get<ElementId>("ParameterId");
                    if (cond.ParameterId == ElementId.InvalidElementId) cond.ParameterId = null;
                cond.ElementId = condition.Get<ElementId>("AsElementId");
                    if (cond.ElementId == ElementId.InvalidElementId) cond.ElementId = null;
                cond.OptValue = condition.Get<string>("AsString");
                // set current values from what's initially loaded from elem
                if (string.IsNullOrEmpty(cond.InitialOptValue)) cond.InitialOptValue = cond.OptValue;
                propOpt.Conditions.Add(cond);
            }
        }
        opt.PropertyOpt = propOpt;

        // grab Filter options
        List<BatchPropertyOptFilter> opts = new List<BatchPropertyOptFilter>();
        // Filters can come back null, so the loop is guarded and the option then gets an empty
        // filter collection.
        IList<Entity> filters = entBatchPropertyOpt.Get<IList<Entity>>("Filters");
        if (filters != null) {
            foreach (Entity filter in filters) {
                BatchPropertyOptFilter filtOpt = new BatchPropertyOptFilter(opt);
                // IsLoading stays true while the stored conditions are attached, and is cleared
                // only after the filter is added to the list.
                filtOpt.IsLoading = true;
                filtOpt.Conditions = new ObservableCollection<BatchPropertyOptFilterCond>();
                foreach (Entity condition in filter.Get<IList<Entity>>("Conditions")) {
                    BatchPropertyOptFilterCond cond = new BatchPropertyOptFilterCond(filtOpt);
                    cond.ParameterId = condition.Get<ElementId>("ParameterId");
                    cond.IsEqual = condition.Get<bool>("IsEqual");
                        // As with the property conditions, InvalidElementId ids are mapped back to
                        // null.
                        if (cond.ParameterId == ElementId.InvalidElementId) cond.ParameterId = null;
                    cond.ElementId = condition.Get<ElementId>("AsElementId");
                        if (cond.ElementId == ElementId.InvalidElementId) cond.ElementId = null;
                    cond.OptValue = condition.Get<string>("AsString");
                    // set current values from what's initially loaded from elem
                    if (string.IsNullOrEmpty(cond.InitialOptValue)) cond.InitialOptValue = cond.OptValue;
                    filtOpt.Conditions.Add(cond);
                }
                opts.Add(filtOpt);
                filtOpt.IsLoading = false;
            }
        }
        // The filters are wrapped in an ObservableCollection once all of them are built.
        opt.Filters = new ObservableCollection<BatchPropertyOptFilter>(opts);

        return opt;

    }

    public static void SaveObjectOption(Document doc, ObjectOpt opt, ref string ErrorMsg) {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveObjectOption)}");

        try {

            using Transaction xAction = new Transaction(doc, "Save Object Option");
            // Entity changes need an open transaction. If an exception skips Commit, disposing the
            // transaction through using rolls the change back.
            xAction.Start();

            var schema = SchemaProvider.ObjectOptionSchema();

            var dao = ElementDaoFactory.Create(opt.Elem);

            // delete the Schema if it exists
            if ( dao.GetEntity(schema).IsValid() ) dao.DeleteEntity( schema );

            // only write the Schema if we have a valid rule
            if (!string.IsNullOrEmpty(opt.Rule)) {

                // A null or empty Rule leaves the element with no entity at all, so clearing the
                // rule removes the stored option. The rule is trimmed, so "  A=1 " is stored as
                // "A=1".
                var entity = EntityDao.EntityDaoFactory.CreateFromSchema( schema );
                entity.Set<string>("Rule", opt.Rule.Trim());

                dao.SetEntity( entity );

            }

            xAction.Commit();

        } catch (Exception ex) {
            // ErrorMsg is written only on failure, so callers can test it after the call.
            ErrorMsg = "**ERROR**: " + ex.Message;
            Logger.LogError("SaveObjectOption", ex);
        }

    }

    public static void SavePropertyOption(Document doc, PropertyOpt opt, ref string ErrorMsg) {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SavePropertyOption)}");

        try {

            using Transaction xAction = new Transaction(doc, "Save Property Option");
            xAction.Start();

            var schema = SchemaProvider.PropertyOptionSchema();
            var cSchema = SchemaProvider.PropertyOptionConditionSchema();

            var dao = ElementDaoFactory.Create(opt.Elem);

            // delete the Schema if it exists
            if (dao.GetEntity(schema).IsValid()) dao.DeleteEntity( schema );

            // only write the Schema if we have valid conditions
            if ( opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule) )
            {

                // Only the first condition's Rule decides whether anything is written. If that
                // rule is empty, the delete above leaves the element with no property option
                // entity.
                var ents = new List<Entity>();
                foreach ( PropertyOptCond cond in opt.Conditions ) {
                    var condEntity = EntityDao.EntityDaoFactory.CreateFromSchema( cSchema );
                    condEntity.Set<string>("Rule", cond.Rule.Trim());
                    condEntity.Set<ElementId>("ParameterId", (cond.ParameterId != null) ? cond.ParameterId : ElementId.InvalidElementId);
                    // ParameterId is set before this check, but a condition with a null
                    // ParameterId is skipped and never added to ents, so it is not saved.
                    if (cond.ParameterId == null) continue;
                    // set value based on its type
                    Parameter? param = opt.Elem.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id == cond.ParameterId);
                    // The value goes into AsElementId when the element's matching parameter stores
                    // an ElementId. Otherwise it goes into AsString, including when no parameter
                    // with that Id is found on opt.Elem. These are the same field names
                    // GetBatchPropertyOption reads from its PropertyOption sub-entity.
                    if (param?.StorageType == StorageType.ElementId) {
                        condEntity.Set<ElementId>("AsElementId", (cond.ElementId != null) ? cond.ElementId : ElementId.InvalidElementId);
                    } else {
                        condEntity.Set<string>("AsString", cond.OptValue);
                    }
                    // WrappedObject is cast to the Revit Entity underneath, and the list holds a
                    // new Entity constructed from it.
                    Entity tempEnt = (Entity)condEntity.WrappedObject;
                    ents.Add(new Entity(tempEnt));
                }

                var entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                // The parent entity holds the condition list and replaces the one deleted above.
                entity.Set<IList<Entity>>("Conditions", ents.ToList());
                dao.SetEntity(entity);

            }

            xAction.Commit();

        } catch (Exception ex) {
            ErrorMsg = "**ERROR**: " + ex.Message;
            Logger.LogError("SavePropertyOption", ex);
        }

    }

    public static void SaveTextOption(Document doc, TextOpt opt, ref string ErrorMsg) {

        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTextOption)}");

        try {

            using Transaction xAction = new Transaction(doc, "Save Text Option");
            xAction.Start();

            var schema = SchemaProvider.TextOptionSchema();
            var cSchema = SchemaProvider.TextOptionConditionSchema();

            var dao = ElementDaoFactory.Create(opt.Elem);

            // delete the Schema if it exists
            if (dao.GetEntity(schema).IsValid()) dao.DeleteEntity( schema );

            // always write the Schema, even if we don't have any valid rules,
            // otherwise they will never get written if nothing changes afterword!!
            var ents = new List<Entity>();
            // Every condition is written, whatever its Rule, with no check on ParameterId-like
            // fields.
            foreach ( TextOptCond cond in opt.Conditions ) {
                var condEntity = EntityDao.EntityDaoFactory.CreateFromSchema(cSchema);
                condEntity.Set<string>("Rule", cond.Rule.Trim());
                condEntity.Set<string>("Prefix", cond.Prefix);
                condEntity.Set<string>("Text", cond.Text);
                condEntity.Set<string>("Suffix", cond.Suffix);
                condEntity.Set<bool>("ReplaceText", cond.ReplaceText);
                Entity tempEnt = (Entity)condEntity.WrappedObject;
                ents.Add(new Entity(tempEnt));
            }

            // The entity is set even when ents is empty. Such a note keeps a valid entity but is
            // then dropped by the Conditions count check in GetTextOptions.
            var entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<IList<Entity>>("Conditions", ents.ToList());
            dao.SetEntity( entity );

            xAction.Commit();

        } catch (Exception ex) {
            // As in the other save methods, the error is logged and passed back through ErrorMsg.
            // The transaction is disposed without Commit.
            ErrorMsg = "**ERROR**: " + ex.Message;
            Logger.LogError("SaveTextOption", ex);
        }

    }

}

}
