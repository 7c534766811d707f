// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): the associative network
// with its variables (name, expression, value), subentity paths, constraint groups, and the
// dimension and point entities that constraints take; only the members the add-ins call. Constraints
// are recorded as given, not solved. A variable's expression is a number or the name of another
// variable of the same network.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public static class SymbolUtilityServices
  {
    public static ObjectId GetBlockModelSpaceId(Database db) =>
      ((BlockTable)db.BlockTableId.GetObject())[BlockTableRecord.ModelSpace];
  }

  public partial class DBPoint : Entity
  {
    public Point3d Position { get; set; }
  }

  public abstract partial class Dimension : Entity
  {
    public bool DynamicDimension { get; set; }
  }

  public partial class RadialDimension : Dimension
  {
    public RadialDimension() { }

    public RadialDimension(Point3d center, Point3d chordPoint, double leaderLength, string dimensionText, ObjectId dimensionStyle)
    {
      Center = center;
      ChordPoint = chordPoint;
      LeaderLength = leaderLength;
      DimensionText = dimensionText;
      DimensionStyle = dimensionStyle;
    }

    public Point3d Center { get; set; }
    public Point3d ChordPoint { get; set; }
    public double LeaderLength { get; set; }
    public string DimensionText { get; set; }
    public ObjectId DimensionStyle { get; set; }
  }

  public partial class DiametricDimension : Dimension { }

  public partial class LineAngularDimension2 : Dimension { }

  public partial class AlignedDimension : Dimension { }

  public abstract partial class AssocAction : DBObject { }

  /// <summary>The actions (variables, constraint groups) of a space, kept under its extension dictionary.</summary>
  public partial class AssocNetwork : AssocAction
  {
    private List<ObjectId> _actions = new List<ObjectId>();

    public ObjectIdCollection GetActions => new ObjectIdCollection(_actions.Where(id => id.IsValid).ToArray());

    public void AddAction(ObjectId actionId, bool alsoSetAsDatabaseOwner)
    {
      _actions = new List<ObjectId>(_actions) { actionId };
      if (alsoSetAsDatabaseOwner) actionId.GetObject().OwnerId = ObjectId;
    }

    /// <summary>The network of an object (a space), created when missing and asked for.</summary>
    public static ObjectId GetInstanceFromObject(ObjectId owningObjectId, bool createIfDoesNotExist, bool addToTopLevelNetwork, string dictionaryKey)
    {
      // addToTopLevelNetwork is ignored in this stub, whereas AutoCAD adds a newly created network
      // to the drawing's top-level network when it is true.
      DBObject owner = owningObjectId.GetObject();
      string key = dictionaryKey == "" ? "ACAD_ASSOCNETWORK" : dictionaryKey;
      var dictionary = owner.ExtensionDictionary.GetObject() as DBDictionary;
      if (dictionary != null && dictionary.Contains(key)) return dictionary.GetAt(key);
      if (!createIfDoesNotExist) return ObjectId.Null;
      if (dictionary == null)
      {
        owner.CreateExtensionDictionary();
        dictionary = (DBDictionary)owner.ExtensionDictionary.GetObject();
      }
      return dictionary.SetAt(key, new AssocNetwork());
    }

    /// <summary>The network of a drawing: that of its model space.</summary>
    public static ObjectId GetInstanceFromDatabase(Database database, bool createIfDoesNotExist, string dictionaryKey) =>
      GetInstanceFromObject(SymbolUtilityServices.GetBlockModelSpaceId(database), createIfDoesNotExist, true, dictionaryKey);
  }

  public partial class AssocVariable : AssocAction
  {
    public string Name { get; private set; } = "";
    public string Expression { get; private set; } = "";
    public ResultBuffer Value { get; set; } = new ResultBuffer();

    /// <summary>
    /// Only renames this variable in the stub, whereas AutoCAD also rewrites other variables'
    /// expressions that name it when updateReferencingExpressions is true.
    /// </summary>
    public void SetName(string newName, bool updateReferencingExpressions) => Name = newName;

    /// <summary>An expression that has no value is refused and the former one kept.</summary>
    public void SetExpression(string newExpression, string evaluatorId, bool checkForCyclicalDependencies,
                              bool updateDependenciesOnReferencedSymbols, ref string errorMessage, bool silentMode)
    {
      // Accepts only a number or another variable's name, and ignores the evaluator, cycle-check,
      // dependency and silent-mode arguments, whereas AutoCAD's evaluator takes full expressions
      // with operators and functions.
      if (Evaluate(newExpression, new HashSet<AssocVariable> { this }) == null)
      {
        errorMessage = "Invalid expression: " + newExpression;
        throw new Runtime.Exception(ErrorStatus.InvalidInput, errorMessage);
      }
      Expression = newExpression;
    }

    /// <summary>The value of the expression (code 40, a real).</summary>
    public string EvaluateExpression(ref ResultBuffer evaluatedExpressionValue)
    {
      double? value = Evaluate(Expression, new HashSet<AssocVariable> { this });
      evaluatedExpressionValue = value.HasValue ? new ResultBuffer(new TypedValue(40, value.Value)) : new ResultBuffer();
      return value.HasValue ? "" : "Invalid expression: " + Expression;
    }

    private double? Evaluate(string expression, HashSet<AssocVariable> seen)
    {
      if (double.TryParse(expression, NumberStyles.Float, CultureInfo.InvariantCulture, out double number)) return number;
      if (!(OwnerId.GetObject() is AssocNetwork network)) return null;
      AssocVariable other = network.GetActions.Cast<ObjectId>().Select(id => id.GetObject()).OfType<AssocVariable>()
        .FirstOrDefault(v => v.Name == expression.Trim());
      return other != null && seen.Add(other) ? other.Evaluate(other.Expression, seen) : null;
    }
  }

  public enum SubentityType { Null = 0, Face = 1, Edge = 2, Vertex = 3 }

  public partial struct SubentityId : IEquatable<SubentityId>
  {
    public SubentityId(SubentityType type, IntPtr index)
    {
      Type = type;
      IndexPtr = index;
    }

    public static SubentityId Null => new SubentityId();

    public SubentityType Type { get; }
    public IntPtr IndexPtr { get; }

    public bool Equals(SubentityId other) => Type == other.Type && IndexPtr == other.IndexPtr;
    public override bool Equals(object obj) => obj is SubentityId id && Equals(id);
    public override int GetHashCode() => (int)Type ^ IndexPtr.GetHashCode();
  }

  public partial struct FullSubentityPath : IEquatable<FullSubentityPath>
  {
    private readonly ObjectId[] _ids;

    public FullSubentityPath(ObjectId[] objectIds, SubentityId subentId)
    {
      _ids = (ObjectId[])objectIds.Clone();
      SubentId = subentId;
    }

    public SubentityId SubentId { get; }

    public ObjectId[] GetObjectIds() => (ObjectId[])(_ids ?? new ObjectId[0]).Clone();

    public bool Equals(FullSubentityPath other) => SubentId.Equals(other.SubentId) && GetObjectIds().SequenceEqual(other.GetObjectIds());
    public override bool Equals(object obj) => obj is FullSubentityPath p && Equals(p);
    public override int GetHashCode() => SubentId.GetHashCode();
    public static bool operator ==(FullSubentityPath a, FullSubentityPath b) => a.Equals(b);
    public static bool operator !=(FullSubentityPath a, FullSubentityPath b) => !a.Equals(b);
  }

  /// <summary>
  /// Names the parts of an entity: a curve has one edge (1) with start (1), end (2) and mid (3)
  /// vertices; any other entity has one vertex (1).
  /// </summary>
  public partial class AssocPersSubentityIdPE : RXObject
  {
    internal static readonly AssocPersSubentityIdPE Instance = new AssocPersSubentityIdPE();

    public SubentityId[] GetAllSubentities(Entity entity, SubentityType subentType)
    {
      if (subentType == SubentityType.Edge) return entity is Curve ? new[] { Id(SubentityType.Edge, 1) } : new SubentityId[0];
      if (subentType != SubentityType.Vertex) return new SubentityId[0];
      return entity is Curve ? new[] { Id(SubentityType.Vertex, 1), Id(SubentityType.Vertex, 2), Id(SubentityType.Vertex, 3) }
                             : new[] { Id(SubentityType.Vertex, 1) };
    }

    /// <summary>
    /// Gives the same three vertices whatever the entity and edge, matching the single-edge layout
    /// of GetAllSubentities, whereas AutoCAD returns the vertices of the edge asked for.
    /// </summary>
    public void GetEdgeVertexSubentities(Entity entity, SubentityId edgeSubentId, ref SubentityId startVertexSubentId,
                                         ref SubentityId endVertexSubentId, ref SubentityId[] otherVertexSubentIds)
    {
      startVertexSubentId = Id(SubentityType.Vertex, 1);
      endVertexSubentId = Id(SubentityType.Vertex, 2);
      otherVertexSubentIds = new[] { Id(SubentityType.Vertex, 3) };
    }

    private static SubentityId Id(SubentityType type, int index) => new SubentityId(type, new IntPtr(index));
  }

  public partial class CompoundObjectId : RXObject
  {
    public CompoundObjectId(ObjectId id, Database hostDatabase) { Leaf = id; }

    public ObjectId Leaf { get; }
  }

  public abstract partial class AssocDependency : DBObject { }

  public partial class AssocValueDependency : AssocDependency
  {
    public CompoundObjectId DependentOn { get; internal set; }

    public void AttachToObject(CompoundObjectId compoundId) => DependentOn = compoundId;
  }

  public abstract partial class AssocDependencyBody : DBObject { }

  public abstract partial class AssocDimDependencyBodyBase : AssocDependencyBody
  {
    private static bool _eraseDimensionIfDependencyIsErased = true;

    /// <summary>Sets the switch and gives back its former value.</summary>
    public static bool SetEraseDimensionIfDependencyIsErased(bool yesNo)
    {
      bool old = _eraseDimensionIfDependencyIsErased;
      _eraseDimensionIfDependencyIsErased = yesNo;
      return old;
    }
  }

  public partial class AssocDimDependencyBody : AssocDimDependencyBodyBase
  {
    public ObjectId Dimension { get; private set; }

    /// <summary>Adds a dependency on the dimension and its body to the drawing.</summary>
    public static void CreateAndPostToDatabase(ObjectId dimId, ref ObjectId dimDepId, ref ObjectId dimDepBodyId)
    {
      Database db = dimId.Database;
      dimDepId = db.AddDBObject(new AssocValueDependency { DependentOn = new CompoundObjectId(dimId, db) });
      dimDepBodyId = db.AddDBObject(new AssocDimDependencyBody { Dimension = dimId });
    }
  }

  public abstract partial class ConstraintGroupNode : RXObject { }

  public partial class ConstrainedGeometry : ConstraintGroupNode
  {
    internal ConstrainedGeometry(FullSubentityPath path) { FullSubentityPaths = new[] { path }; }

    public FullSubentityPath[] FullSubentityPaths { get; }
  }

  public partial class ConstrainedCurve : ConstrainedGeometry
  {
    internal ConstrainedCurve(FullSubentityPath path) : base(path) { }

    /// <summary>The start and end points of the curve.</summary>
    public ConstrainedImplicitPoint[] ConstrainedImplicitPoints => new[] { 1, 2 }.Select(i =>
      new ConstrainedImplicitPoint(new FullSubentityPath(FullSubentityPaths[0].GetObjectIds(), new SubentityId(SubentityType.Vertex, new IntPtr(i))))).ToArray();
  }

  public partial class ConstrainedLine : ConstrainedCurve
  {
    internal ConstrainedLine(FullSubentityPath path) : base(path) { }
  }

  public partial class ConstrainedPoint : ConstrainedGeometry
  {
    internal ConstrainedPoint(FullSubentityPath path) : base(path) { }
  }

  public partial class ConstrainedImplicitPoint : ConstrainedPoint
  {
    internal ConstrainedImplicitPoint(FullSubentityPath path) : base(path) { }
  }

  public partial class GeometricalConstraint : ConstraintGroupNode
  {
    public enum ConstraintType
    {
      Horizontal, Vertical, Parallel, Perpendicular, Normal, Colinear, Coincident, Concentric, Tangent, EqualRadius,
      EqualLength, Symmetric, G2Smooth, Fix,
    }

    internal GeometricalConstraint(ConstraintType type, ConstrainedGeometry[] geometries)
    {
      Type = type;
      Geometries = geometries;
    }

    public ConstraintType Type { get; }
    public ConstrainedGeometry[] Geometries { get; }
  }

  /// <summary>A constraint whose value comes from a variable (valueDependencyId), shown by a dimension.</summary>
  public partial class ExplicitConstraint : GeometricalConstraint
  {
    internal ExplicitConstraint(ConstrainedGeometry[] geometries, ObjectId valueDependencyId, ObjectId dimDependencyId)
      : base(ConstraintType.Fix, geometries)
    {
      ValueDependencyId = valueDependencyId;
      DimDependencyId = dimDependencyId;
    }

    public ObjectId ValueDependencyId { get; }
    public ObjectId DimDependencyId { get; }
  }

  public partial class DistanceConstraint : ExplicitConstraint
  {
    public enum DistanceDirectionType { NotDirected = 0, FixedDirection = 1, PerpendicularToLine = 2, ParallelToLine = 3 }

    internal DistanceConstraint(ConstrainedGeometry[] geometries, ObjectId value, ObjectId dim) : base(geometries, value, dim) { }
  }

  public partial class AngularConstraint : ExplicitConstraint
  {
    public enum AngularSectorType { ParallelAntiClockwise = 0, AntiParallelClockwise = 1, ParallelClockwise = 2, AntiParallelAntiClockwise = 3 }

    internal AngularConstraint(ConstrainedGeometry[] geometries, ObjectId value, ObjectId dim) : base(geometries, value, dim) { }
  }

  public partial class RadiusDiameterConstraint : ExplicitConstraint
  {
    public enum RadDiaConstrType { CircleRadius = 0, CircleDiameter = 1, MinorRadius = 2, MajorRadius = 3 }

    internal RadiusDiameterConstraint(ConstrainedGeometry[] geometries, ObjectId value, ObjectId dim) : base(geometries, value, dim) { }
  }

  /// <summary>Geometries and constraints on one plane, recorded in the order given.</summary>
  public partial class Assoc2dConstraintGroup : AssocAction
  {
    private readonly List<ConstrainedGeometry> _geometries = new List<ConstrainedGeometry>();

    public Assoc2dConstraintGroup(Plane plane) { WorkPlane = plane; }

    public Plane WorkPlane { get; }

    public ConstrainedGeometry[] ConstrainedGeometries => _geometries.ToArray();

    public List<GeometricalConstraint> Constraints { get; } = new List<GeometricalConstraint>();

    public ConstrainedGeometry AddConstrainedGeometry(FullSubentityPath subentPath)
    {
      ObjectId[] ids = subentPath.GetObjectIds();
      DBObject obj = ids.Length > 0 ? ids[ids.Length - 1].GetObject() : null;
      // Edges other than lines become plain ConstrainedCurve here, whereas AutoCAD gives circles,
      // arcs, ellipses and splines their own constrained-geometry types.
      ConstrainedGeometry geometry = subentPath.SubentId.Type == SubentityType.Edge
        ? (obj is Line ? new ConstrainedLine(subentPath) : new ConstrainedCurve(subentPath))
        : (ConstrainedGeometry)new ConstrainedPoint(subentPath);
      _geometries.Add(geometry);
      return geometry;
    }

    public GeometricalConstraint AddGeometricalConstraint(GeometricalConstraint.ConstraintType type, FullSubentityPath[] paths) =>
      AddGeometricalConstraint(type, paths.Select(p => _geometries.FirstOrDefault(g => g.FullSubentityPaths.Contains(p)) ?? AddConstrainedGeometry(p)).ToArray());

    public GeometricalConstraint AddGeometricalConstraint(GeometricalConstraint.ConstraintType type, ConstrainedGeometry[] geometries) =>
      Add(new GeometricalConstraint(type, geometries));

    /// <summary>
    /// The radius/diameter type is ignored, so every such constraint is recorded the same way,
    /// whereas AutoCAD constrains a radius, a diameter or an ellipse radius according to it.
    /// </summary>
    public RadiusDiameterConstraint AddRadiusDiameterConstraint(ConstrainedGeometry geometry, RadiusDiameterConstraint.RadDiaConstrType type,
                                                                ObjectId valueDependencyId, ObjectId dimDependencyId) =>
      Add(new RadiusDiameterConstraint(new[] { geometry }, valueDependencyId, dimDependencyId));

    /// <summary>
    /// Direction type, fixed direction and direction line are ignored in this stub, whereas AutoCAD
    /// uses them to choose the direction in which the distance is measured.
    /// </summary>
    public DistanceConstraint AddDistanceConstraint(ConstrainedGeometry geometry1, ConstrainedGeometry geometry2,
                                                    DistanceConstraint.DistanceDirectionType directionType, ObjectId valueDependencyId,
                                                    ObjectId dimDependencyId, Vector3d fixedDirection, ConstrainedLine directionLine) =>
      Add(new DistanceConstraint(new[] { geometry1, geometry2 }, valueDependencyId, dimDependencyId));

    /// <summary>
    /// The sector type is ignored in this stub, whereas AutoCAD uses it to choose which of the
    /// angles between the two lines is constrained.
    /// </summary>
    public AngularConstraint AddAngularConstraint(ConstrainedLine line1, ConstrainedLine line2, AngularConstraint.AngularSectorType sectorType,
                                                  ObjectId valueDependencyId, ObjectId dimDependencyId) =>
      Add(new AngularConstraint(new ConstrainedGeometry[] { line1, line2 }, valueDependencyId, dimDependencyId));

    private T Add<T>(T constraint) where T : GeometricalConstraint
    {
      Constraints.Add(constraint);
      return constraint;
    }
  }
}
