/*
 * Stores option data on elements through the DAO layer and reads it back. F and Dto build schema
 * DTOs; EntityDaoFactory.CreateFromSchema turns a DTO into an entity DAO;
 * ElementDaoFactory.Create(element).SetEntity stores the entity; GetEntity and HasEntity read it
 * back. One fact does a round trip with unit conversion, one builds an unregistered schema holding
 * every storage kind, one checks deletion and unknown schemas, and one checks the errors. A
 * sub-schema DTO has to be built before the parent that names its GUID, so TransformSchemas builds
 * the condition schema first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.DataIsolation.Fields;
using Xunit;

/// <summary>
/// The add-in's option data on elements, through the DAOs over the Revit stand-in. Schema DTOs are
/// shaped as the add-in's SchemaMapper makes them from MySchemas' layouts; each test uses new GUIDs,
/// because the session's schema registry is shared.
/// </summary>
public class ExtensibleStorageTests
{
    /// <summary>
    /// Defaults to a plain field: container "Simple", an empty spec string when no spec is given,
    /// and Guid.Empty as the sub-schema.
    /// </summary>
    static FieldDto F(string name, Type type, string container = "Simple", ForgeTypeId spec = null, Guid? sub = null) =>
        new FieldDto { Name = name, FieldType = type, ContainerType = container, SpecTypeId = spec?.TypeId ?? "", SubSchemaGUID = sub ?? Guid.Empty };

    static SchemaDto Dto(string name, params FieldDto[] fields)
    {
        var dto = new SchemaDto(Guid.NewGuid().ToString()) { Name = name, ReadAccessLevel = AccessLevelDto.Public, WriteAccessLevel = AccessLevelDto.Public };
        // Each field points back to its schema before it is added to the list.
        foreach (var f in fields) { f.Schema = dto; dto.Fields.Add(f); }
        return dto;
    }

    /// <summary>
    /// Get and Set take units as DTOs, so each ForgeTypeId goes through the add-in's mapper.
    /// </summary>
    static ForgeTypeIdDto Unit(ForgeTypeId unit) => MapperFactory.GetForgeTypeIdMapper().MapToDto(unit);

    // TransformOption / TransformOptionCondition of MySchemas.
    static (SchemaDto opt, SchemaDto cond) TransformSchemas()
    {
        var cond = Dto("TransformOptionCondition", F("Rule", typeof(string)), F("Translate", typeof(bool)),
            F("X", typeof(double), spec: SpecTypeId.Length), F("RotatePlane1", typeof(ElementId)), F("RotateAngle", typeof(double), spec: SpecTypeId.Angle));
        // Conditions is an array of entities of the condition schema, found through that schema's
        // GUID.
        var opt = Dto("TransformOption", F("Conditions", typeof(Entity), "Array", sub: new Guid(cond.Guid)));
        return (opt, cond);
    }

    [Fact]
    public void OptionDataWrittenToAnElementIsReadBack()
    {
        var doc = new Document();
        var wall = doc.AddElement(new Element(), BuiltInCategory.OST_Walls);
        var plane = doc.AddElement(new Element());
        var (optSchema, condSchema) = TransformSchemas();

        var cond = EntityDaoFactory.CreateFromSchema(condSchema);
        cond.Set<string>("Rule", "EL-A");
        cond.Set<bool>("Translate", true);
        // 609.6 mm is 2 ft; it is read back in feet as 2.0 below.
        cond.Set<double>("X", 609.6, Unit(UnitTypeId.Millimeters));
        cond.Set<ElementId>("RotatePlane1", plane.Id);
        // 90 degrees is stored as π/2; it is read back without a unit as π/2 and in degrees as 90.
        cond.Set<double>("RotateAngle", 90.0, Unit(UnitTypeId.Degrees));
        // Taken before Rule is changed on the next line; "EL-A" is read back below, so the stored
        // entity does not see that later Set.
        var stored = (Entity)EntityDaoFactory.CreateFromDao(cond).WrappedObject;
        cond.Set<string>("Rule", "changed after the copy");
        var opt = EntityDaoFactory.CreateFromSchema(optSchema);
        opt.Set<IList<Entity>>("Conditions", new List<Entity> { stored });
        ElementDaoFactory.Create(wall).SetEntity(opt);

        var wallDao = ElementDaoFactory.Create(wall);
        Assert.Same(wall, wallDao.GetElement());
        Assert.True(wallDao.HasEntity(optSchema));
        Assert.False(ElementDaoFactory.Create(plane).HasEntity(optSchema));
        var read = EntityDaoFactory.CreateFromEntity(wallDao.GetEntity(optSchema).Get<IList<Entity>>("Conditions").Single());
        // A field can be named by its string or by a field that FieldFactory builds from the DTO;
        // both resolve the same way.
        Assert.Equal("EL-A", read.Get<string>(FieldFactory.CreateField(condSchema, "Rule")));
        Assert.True(read.Get<bool>("Translate"));
        Assert.Equal(2.0, read.Get<double>("X", Unit(UnitTypeId.Feet)), 9);
        // With no unit, the value comes back as stored, here in radians.
        Assert.Equal(Math.PI / 2, read.Get<double>("RotateAngle"), 9);
        Assert.Equal(90.0, read.Get<double>(FieldFactory.CreateField(condSchema, "RotateAngle"), Unit(UnitTypeId.Degrees)), 9);
        Assert.Equal(plane.Id, read.Get<ElementId>("RotatePlane1"));

        // An entity read from the element is a copy: a change reaches the element only when set.
        var copy = wallDao.GetEntity(optSchema);
        // This only changes the copy; the element's entity still holds one condition until
        // SetEntity stores the copy.
        copy.Clear("Conditions");
        Assert.Single(wallDao.GetEntity(optSchema).Get<IList<Entity>>("Conditions"));
        wallDao.SetEntity(copy);
        Assert.Empty(wallDao.GetEntity(optSchema).Get<IList<Entity>>("Conditions"));
    }

    [Fact]
    public void MissingSchemaIsBuiltFromItsDtoWithEveryStorageKind()
    {
        var sub = Dto("SolveInPlaceGroup", F("GroupId", typeof(ElementId)));
        var schema = Dto("AllKinds", F("Text", typeof(string)), F("Id", typeof(ElementId)), F("Flag", typeof(bool)), F("Mode", typeof(int)),
            F("Offset", typeof(double), spec: SpecTypeId.Length), F("Asset", typeof(long)), F("Point", typeof(XYZ)), F("Key", typeof(Guid)),
            F("Group", typeof(Entity), sub: new Guid(sub.Guid)), F("Groups", typeof(Entity), "Array", sub: new Guid(sub.Guid)),
            F("Names", typeof(string), "Array"), F("Keys", typeof(Guid), "Array"));
        // The schema is not registered yet; the Lookup after SetEntity shows that storing the
        // entity built it from the DTO.
        Assert.Null(Schema.Lookup(new Guid(schema.Guid)));

        var doc = new Document();
        var info = doc.ProjectInformation;
        var group = EntityDaoFactory.CreateFromSchema(sub);
        group.Set<ElementId>("GroupId", new ElementId(77L));
        var key = Guid.NewGuid();
        var ent = EntityDaoFactory.CreateFromSchema(schema);
        ent.Set<string>("Text", "A");
        ent.Set<ElementId>("Id", info.Id);
        ent.Set<bool>("Flag", true);
        ent.Set<int>("Mode", 3);
        // 6 in is 0.5 ft, as checked below.
        ent.Set<double>("Offset", 6.0, Unit(UnitTypeId.Inches));
        // 2^40 is outside the int range, so it checks that the full long is stored.
        ent.Set<long>("Asset", 1L << 40);
        ent.Set<XYZ>("Point", new XYZ(1, 2, 3));
        ent.Set<Guid>("Key", key);
        ent.Set<Entity>("Group", (Entity)group.WrappedObject);
        ent.Set<IList<Entity>>("Groups", new List<Entity> { (Entity)group.WrappedObject });
        ent.Set<IList<string>>("Names", new List<string> { "a", "b" });
        ent.Set<IList<Guid>>("Keys", new List<Guid> { key });
        ElementDaoFactory.Create(info).SetEntity(ent);

        var built = Schema.Lookup(new Guid(schema.Guid));
        Assert.Equal(("AllKinds", AccessLevel.Public), (built.SchemaName, built.WriteAccessLevel));
        Assert.Equal(ContainerType.Array, built.GetField("Groups").ContainerType);
        Assert.Equal(new Guid(sub.Guid), built.GetField("Groups").SubSchemaGUID);
        Assert.Equal(SpecTypeId.Length, built.GetField("Offset").GetSpecTypeId());

        var r = ElementDaoFactory.Create(info).GetEntity(schema);
        Assert.Equal(("A", info.Id, true, 3, 1L << 40, key), (r.Get<string>("Text"), r.Get<ElementId>("Id"), r.Get<bool>("Flag"), r.Get<int>("Mode"), r.Get<long>("Asset"), r.Get<Guid>("Key")));
        Assert.Equal(0.5, r.Get<double>("Offset", Unit(UnitTypeId.Feet)), 9);
        Assert.True(new XYZ(1, 2, 3).IsAlmostEqualTo(r.Get<XYZ>("Point")));
        // Group is read through a new DAO, and Groups through Revit's own Entity.Get; both give
        // 77.
        Assert.Equal(77L, EntityDaoFactory.CreateFromEntity(r.Get<Entity>("Group")).Get<ElementId>("GroupId").Value);
        Assert.Equal(77L, r.Get<IList<Entity>>("Groups").Single().Get<ElementId>("GroupId").Value);
        Assert.Equal(new[] { "a", "b" }, r.Get<IList<string>>("Names"));
        Assert.Equal(new[] { key }, r.Get<IList<Guid>>("Keys"));
    }

    [Fact]
    public void DeletedEntityIsGoneAndUnknownSchemasAreLeftUnregistered()
    {
        var doc = new Document();
        var view = doc.AddElement(new Element());
        var flag = Dto("FlattenedSheets", F("Value", typeof(bool)));
        var dao = ElementDaoFactory.Create(view);
        var ent = EntityDaoFactory.CreateFromSchema(flag);
        ent.Set<bool>("Value", true);
        dao.SetEntity(ent);

        dao.DeleteEntity(flag);
        // After deletion GetEntity gives an invalid entity, not null.
        Assert.False(dao.GetEntity(flag).IsValid());
        Assert.False(dao.HasEntity(flag));

        // Reading or deleting under a schema the session never registered neither throws nor registers it.
        var unknown = Dto("Unknown", F("Value", typeof(bool)));
        Assert.False(dao.GetEntity(unknown).IsValid());
        dao.DeleteEntity(unknown);
        Assert.Null(Schema.Lookup(new Guid(unknown.Guid)));
        // A null element gives no DAO.
        Assert.Null(ElementDaoFactory.Create(null));
    }

    [Fact]
    public void WrongFieldsSchemasAndEntitiesAreRefused()
    {
        var doc = new Document();
        var elem = doc.AddElement(new Element());
        var (optSchema, condSchema) = TransformSchemas();
        var cond = EntityDaoFactory.CreateFromSchema(condSchema);

        // FieldFactory throws System.ArgumentException, while entity reads throw Revit's
        // ArgumentException.
        Assert.Throws<ArgumentException>(() => FieldFactory.CreateField(condSchema, "NoSuchField"));
        Assert.Throws<Autodesk.Revit.Exceptions.ArgumentException>(() => cond.Get<string>("NoSuchField"));
        // Rule is a string field, so reading it as int is refused.
        Assert.Throws<Autodesk.Revit.Exceptions.ArgumentException>(() => cond.Get<int>("Rule"));
        // A field of another schema, and a sub-entity of the wrong schema.
        Assert.Throws<Autodesk.Revit.Exceptions.ArgumentException>(() => cond.Get<IList<Entity>>(FieldFactory.CreateField(optSchema, "Conditions")));
        var opt = EntityDaoFactory.CreateFromSchema(optSchema);
        // The entity given here is of the option schema, but Conditions takes entities of the
        // condition schema.
        Assert.Throws<Autodesk.Revit.Exceptions.ArgumentException>(() => opt.Set<IList<Entity>>("Conditions", new List<Entity> { (Entity)opt.WrappedObject }));
        // An entity read from an element that has none cannot be stored.
        var none = ElementDaoFactory.Create(elem).GetEntity(condSchema);
        // The element has no condition entity, so none is invalid and SetEntity refuses it.
        Assert.Throws<Autodesk.Revit.Exceptions.ArgumentException>(() => ElementDaoFactory.Create(elem).SetEntity(none));
        // A map field cannot be described by a FieldDto, and a malformed GUID is no schema.
        Assert.Throws<NotSupportedException>(() => EntityDaoFactory.CreateFromSchema(Dto("Map", F("ByName", typeof(string), "Map"))));
        Assert.Throws<FormatException>(() => EntityDaoFactory.CreateFromSchema(new SchemaDto("not a guid") { Name = "Bad" }));
    }
}
