// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): block references with
// their attributes and dynamic properties; only the members the add-ins call. Dynamic properties are
// authored in the host's block editor, which has no API: here a definition lists them in
// DynamicPropertyDefinitions (stand-in only), and each reference gets its own copies.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public partial class BlockTableRecord
  {
    /// <summary>Stand-in only: the dynamic properties of the block, with their default values.</summary>
    public List<DynamicBlockReferenceProperty> DynamicPropertyDefinitions { get; } = new List<DynamicBlockReferenceProperty>();

    public bool IsDynamicBlock => DynamicPropertyDefinitions.Count > 0;

    public bool IsLayout => Name == ModelSpace || Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase);

    public bool IsAnonymous => Name.StartsWith("*") && !IsLayout;

    public bool HasAttributeDefinitions => _entities.Any(id => id.GetObject() is AttributeDefinition);
  }

  public partial class BlockReference : Entity
  {
    private DynamicBlockReferencePropertyCollection _dynamicProperties;

    public BlockReference(Point3d position, ObjectId blockTableRecord)
    {
      Position = position;
      BlockTableRecord = blockTableRecord;
      AttributeCollection = new AttributeCollection(this);
    }

    public ObjectId BlockTableRecord { get; }
    public Point3d Position { get; set; }
    public double Rotation { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public AttributeCollection AttributeCollection { get; }

    private BlockTableRecord Definition => BlockTableRecord.GetObject() as BlockTableRecord;

    public string Name => Definition?.Name ?? "";

    public bool IsDynamicBlock => Definition?.IsDynamicBlock ?? false;

    /// <summary>The definition that the dynamic properties come from (the block itself here).</summary>
    public ObjectId DynamicBlockTableRecord => BlockTableRecord;

    public DynamicBlockReferencePropertyCollection DynamicBlockReferencePropertyCollection =>
      _dynamicProperties ?? (_dynamicProperties = new DynamicBlockReferencePropertyCollection(
        (Definition?.DynamicPropertyDefinitions ?? new List<DynamicBlockReferenceProperty>()).Select(d => d.CopyForReference())));

    /// <summary>From the block's coordinates to the world: rotation about the normal, then to Position.</summary>
    public Matrix3d BlockTransform =>
      Matrix3d.Displacement(Position.GetAsVector()) * Matrix3d.PlaneToWorld(Normal) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin);

    public override string ToString() => base.ToString() + " \"" + Name + "\" at " + Position + " rotation=" +
      Rotation.ToString(CultureInfo.InvariantCulture) + string.Concat(AttributeCollection.Ids.Select(id => " " + id.GetObject()));
  }

  public partial class AttributeCollection
  {
    private readonly BlockReference _owner;
    internal readonly List<ObjectId> Ids = new List<ObjectId>();

    internal AttributeCollection(BlockReference owner) { _owner = owner; }

    public int Count => Ids.Count;

    public ObjectId this[int index] => Ids[index];

    /// <summary>Adds the attribute to the drawing, owned by the block reference (which must be in the drawing).</summary>
    public ObjectId AppendAttribute(AttributeReference attributeToAdd)
    {
      ObjectId id = _owner.Database.AddDBObject(attributeToAdd);
      attributeToAdd.OwnerId = _owner.ObjectId;
      attributeToAdd.LayerId = _owner.LayerId;
      Ids.Add(id);
      return id;
    }
  }

  public partial class AttributeDefinition : DBText
  {
    public string Tag { get; set; } = "";
    public string Prompt { get; set; } = "";
    public bool Constant { get; set; }
  }

  public partial class AttributeReference : DBText
  {
    public string Tag { get; set; } = "";

    /// <summary>Takes the definition's tag, text, height and justification, placed by the block's transform.</summary>
    public void SetAttributeFromBlock(AttributeDefinition attributeDefinition, Matrix3d blockTransform)
    {
      Vector3d x = Vector3d.XAxis.TransformBy(blockTransform);
      Tag = attributeDefinition.Tag;
      TextString = attributeDefinition.TextString;
      TextStyleId = attributeDefinition.TextStyleId;
      Height = attributeDefinition.Height * x.Length;
      Rotation = attributeDefinition.Rotation + Math.Atan2(x.Y, x.X);
      HorizontalMode = attributeDefinition.HorizontalMode;
      VerticalMode = attributeDefinition.VerticalMode;
      Position = attributeDefinition.Position.TransformBy(blockTransform);
      AlignmentPoint = attributeDefinition.AlignmentPoint.TransformBy(blockTransform);
    }

    public override string ToString() => Tag + "=\"" + ShownText + "\"";
  }

  public partial class DynamicBlockReferencePropertyCollection : DisposableWrapper, IEnumerable
  {
    private readonly List<DynamicBlockReferenceProperty> _properties;

    internal DynamicBlockReferencePropertyCollection(IEnumerable<DynamicBlockReferenceProperty> properties)
    {
      _properties = properties.ToList();
    }

    public int Count => _properties.Count;

    public DynamicBlockReferenceProperty this[int index] => _properties[index];

    public IEnumerator GetEnumerator() => _properties.GetEnumerator();
  }

  /// <summary>
  /// A dynamic property: type codes 1 real, 2 Int32, 3 Int16, 4 byte, 5 text, 13 Int64. A value must
  /// convert to the type and, where allowed values are listed, be one of them.
  /// </summary>
  public partial class DynamicBlockReferenceProperty
  {
    private static readonly Dictionary<short, Type> Types = new Dictionary<short, Type>
    {
      { 1, typeof(double) }, { 2, typeof(int) }, { 3, typeof(short) }, { 4, typeof(byte) }, { 5, typeof(string) }, { 13, typeof(long) },
    };

    private readonly object[] _allowedValues;
    private object _value;

    /// <summary>Stand-in only: defines a property of a dynamic block.</summary>
    public DynamicBlockReferenceProperty(string propertyName, short propertyTypeCode, object value, bool readOnly, params object[] allowedValues)
    {
      PropertyName = propertyName;
      PropertyTypeCode = propertyTypeCode;
      ReadOnly = readOnly;
      _allowedValues = allowedValues;
      _value = value;
    }

    public string PropertyName { get; }
    public short PropertyTypeCode { get; }
    public bool ReadOnly { get; }

    public object Value
    {
      get => _value;
      set
      {
        object converted;
        try
        {
          converted = Convert.ChangeType(value, Types[PropertyTypeCode], CultureInfo.InvariantCulture);
        }
        catch (SystemException)
        {
          throw new Runtime.Exception(ErrorStatus.InvalidInput);
        }
        if (ReadOnly || (_allowedValues.Length > 0 && !_allowedValues.Contains(converted)))
          throw new Runtime.Exception(ErrorStatus.InvalidInput);
        _value = converted;
      }
    }

    public object[] GetAllowedValues() => (object[])_allowedValues.Clone();

    internal DynamicBlockReferenceProperty CopyForReference() =>
      new DynamicBlockReferenceProperty(PropertyName, PropertyTypeCode, _value, ReadOnly, _allowedValues);
  }
}
