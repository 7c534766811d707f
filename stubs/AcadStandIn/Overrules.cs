// Stand-in for the CAD host's managed API (overrules in Runtime, DatabaseServices and GraphicsInterface,
// and the protocol extensions reached through QueryX); only the members the add-ins call. Overrules
// run where the host runs them: Close when a modified object closes, Erase when an object is erased or
// unerased, and CloneMeForDragging/WorldDraw while the host drags objects (Editor.DragCopies and
// Editor.DrawDragged play that part here).
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Runtime
{
  public abstract partial class Overrule : RXObject
  {
    private static readonly List<KeyValuePair<RXClass, Overrule>> Registered = new List<KeyValuePair<RXClass, Overrule>>();

    /// <summary>The host's global switch: no overrule runs while it is off.</summary>
    public static bool Overruling { get; set; }

    public static void AddOverrule(RXClass targetClass, Overrule overrule, bool bAtLast)
    {
      var entry = new KeyValuePair<RXClass, Overrule>(targetClass, overrule);
      if (bAtLast) Registered.Add(entry);
      else Registered.Insert(0, entry);
    }

    public static void RemoveOverrule(RXClass targetClass, Overrule overrule) =>
      Registered.RemoveAll(e => e.Key == targetClass && e.Value == overrule);

    /// <summary>The overrules of kind T that apply to the object: registered for its class or a base of it.</summary>
    internal static List<T> For<T>(RXObject obj) where T : Overrule
    {
      var found = new List<T>();
      if (!Overruling) return found;
      RXClass objClass = obj.GetRXClass();
      foreach (var entry in Registered.ToArray())
        if (entry.Value is T overrule && objClass.IsDerivedFrom(entry.Key)) found.Add(overrule);
      return found;
    }
  }

  public abstract partial class RXObject
  {
    private static readonly List<RXObject> Extensions = new List<RXObject>();

    /// <summary>The protocol extension of the given class that this object's class carries, as a handle; zero when none.</summary>
    public IntPtr QueryX(RXClass protocolClass)
    {
      RXObject extension = protocolClass == GetClass(typeof(AssocPersSubentityIdPE)) && this is Entity
        ? AssocPersSubentityIdPE.Instance
        : null;
      if (extension == null) return IntPtr.Zero;
      lock (Extensions)
      {
        if (!Extensions.Contains(extension)) Extensions.Add(extension);
        return new IntPtr(Extensions.IndexOf(extension) + 1);
      }
    }

    /// <summary>The managed object behind a handle that QueryX gave.</summary>
    public static RXObject Create(IntPtr unmanagedPointer, bool autoDelete)
    {
      lock (Extensions)
      {
        int index = unmanagedPointer.ToInt32() - 1;
        return index >= 0 && index < Extensions.Count ? Extensions[index] : null;
      }
    }

    /// <summary>Copies the source's settings into this object (objects of the same class).</summary>
    public virtual void CopyFrom(RXObject source) => throw new Exception(ErrorStatus.NotApplicable);
  }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
  public partial class ObjectOverrule : Overrule
  {
    public virtual void Close(DBObject dbObject) { }

    /// <summary>Called after the object's erase flag has changed.</summary>
    public virtual void Erase(DBObject dbObject, bool erasing) { }
  }

  public partial class TransformOverrule : Overrule
  {
    /// <summary>True: the host drags a copy of the entity, not the entity itself.</summary>
    public virtual bool CloneMeForDragging(Entity entity) => true;
  }

  public abstract partial class DBObject
  {
    partial void OnClose()
    {
      foreach (ObjectOverrule overrule in Overrule.For<ObjectOverrule>(this)) overrule.Close(this);
    }

    partial void OnErased(bool erasing)
    {
      foreach (ObjectOverrule overrule in Overrule.For<ObjectOverrule>(this)) overrule.Erase(this, erasing);
    }
  }

  public abstract partial class Entity
  {
    /// <summary>A copy outside the drawing, transformed by the matrix (what the host drags).</summary>
    internal virtual Entity TransformedCopy(Matrix3d transform) => throw new Runtime.Exception(ErrorStatus.NotApplicable);
  }

  public partial class Line
  {
    internal override Entity TransformedCopy(Matrix3d m) =>
      new Line(StartPoint.TransformBy(m), EndPoint.TransformBy(m)) { LayerId = LayerId };
  }

  public partial class Circle
  {
    internal override Entity TransformedCopy(Matrix3d m) =>
      new Circle(Center.TransformBy(m), Normal, Radius * Vector3d.XAxis.TransformBy(m).Length) { LayerId = LayerId };
  }

  public partial class Arc
  {
    internal override Entity TransformedCopy(Matrix3d m)
    {
      Vector3d x = Vector3d.XAxis.TransformBy(m);
      double turn = Math.Atan2(x.Y, x.X);
      return new Arc(Center.TransformBy(m), Radius * x.Length, StartAngle + turn, EndAngle + turn) { LayerId = LayerId };
    }
  }

  public partial class Polyline
  {
    internal override Entity TransformedCopy(Matrix3d m)
    {
      var copy = new Polyline { Closed = Closed, LayerId = LayerId };
      for (int i = 0; i < NumberOfVertices; i++)
      {
        Point3d p = GetPoint3dAt(i).TransformBy(m);
        copy.Elevation = p.Z;
        copy.AddVertexAt(i, new Point2d(p.X, p.Y), GetBulgeAt(i), 0, 0);
      }
      return copy;
    }
  }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
  public partial class DrawableOverrule : Overrule
  {
    /// <summary>The host's own drawing of the drawable; nothing is rendered here.</summary>
    public virtual bool WorldDraw(Drawable drawable, WorldDraw wd) => true;
  }
}

namespace Autodesk.AutoCAD.EditorInput
{
  public partial class Editor
  {
    /// <summary>
    /// Stand-in only: plays the host's drag of drawing objects (MOVE, ROTATE, grips). Each entity is
    /// offered to the transform overrules (CloneMeForDragging); then a copy outside the drawing,
    /// transformed by the matrix, is drawn as a drag frame.
    /// </summary>
    public void DragCopies(ObjectId[] ids, Matrix3d transform)
    {
      foreach (ObjectId id in ids)
      {
        var entity = (Entity)id.GetObject();
        foreach (TransformOverrule overrule in Overrule.For<TransformOverrule>(entity)) overrule.CloneMeForDragging(entity);
        DrawDragged(entity.TransformedCopy(transform));
      }
    }

    /// <summary>Temporary graphics, gone at the next redraw; nothing is drawn here.</summary>
    public void DrawVector(Point3d from, Point3d to, int color, bool drawHighlighted) { }

    /// <summary>Stand-in only: draws an entity as the host draws a drag frame or the preview of an entity being drawn (LINE, CIRCLE ...).</summary>
    public void DrawDragged(Entity entity)
    {
      var draw = new WorldDraw { IsDragging = true };
      foreach (DrawableOverrule overrule in Overrule.For<DrawableOverrule>(entity)) overrule.WorldDraw(entity, draw);
    }
  }
}
