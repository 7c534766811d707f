// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Runtime): the CAD program cannot be had
// here, so this plain replacement holds only the members the add-ins call.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Autodesk.AutoCAD.Runtime
{
  /// <summary>
  /// Imitates the host runtime in plain managed code: command attributes, error codes and
  /// exceptions, run-time classes, and distance conversion.
  /// </summary>
  [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
  public sealed class CommandMethodAttribute : Attribute
  {
    public CommandMethodAttribute(string globalName) { GlobalName = globalName; }

    public CommandMethodAttribute(string groupName, string globalName, string localizedNameId, CommandFlags flags,
                                  Type contextMenuExtensionType, string helpFileName, string helpTopic)
    {
      GroupName = groupName;
      GlobalName = globalName;
      Flags = flags;
    }

    public string GroupName { get; }
    public string GlobalName { get; }
    public CommandFlags Flags { get; }
  }

  [Flags]
  public enum CommandFlags { Modal = 0 }

  public interface IExtensionApplication
  {
    void Initialize();
    void Terminate();
  }

  public enum ErrorStatus
  {
    OK = 0,
    NotApplicable = 2,
    InvalidInput = 3,
    NullObjectId = 5,
    KeyNotFound = 52,
    WasErased = 80,
    InvalidOffset = 157,
  }

  public class Exception : System.Exception
  {
    public Exception(ErrorStatus errorStatus) : this(errorStatus, "e" + errorStatus) { }

    public Exception(ErrorStatus errorStatus, string message) : base(message) { ErrorStatus = errorStatus; }

    public ErrorStatus ErrorStatus { get; }
  }

  public abstract partial class DisposableWrapper : MarshalByRefObject, IDisposable
  {
    public bool IsDisposed { get; private set; }

    public void Dispose()
    {
      IsDisposed = true;
    }

    public override bool Equals(object obj) => ReferenceEquals(this, obj);

    public override int GetHashCode() => base.GetHashCode();

    public static bool operator ==(DisposableWrapper a, DisposableWrapper b) => a is null ? b is null : a.Equals(b);

    public static bool operator !=(DisposableWrapper a, DisposableWrapper b) => !(a == b);
  }

  public abstract partial class RXObject : DisposableWrapper
  {
    public static RXClass GetClass(Type type) => RXClass.For(type);

    public RXClass GetRXClass() => RXClass.For(GetType());
  }

  /// <summary>Run-time class of a host type, named as the host's object model names it (AcDbLine, AcDbCircle, ...).</summary>
  public partial class RXClass : RXObject
  {
    private static readonly Dictionary<Type, RXClass> Classes = new Dictionary<Type, RXClass>();
    private readonly Type _type;

    private RXClass(Type type) { _type = type; }

    internal static RXClass For(Type type)
    {
      lock (Classes)
      {
        if (!Classes.TryGetValue(type, out RXClass rx)) Classes[type] = rx = new RXClass(type);
        return rx;
      }
    }

    public string Name
    {
      get
      {
        string name = _type.Name;
        if (name == "Polyline2d" || name == "Polyline3d") return "AcDb" + name.Substring(8) + "Polyline";
        return "AcDb" + (name.StartsWith("DB") ? name.Substring(2) : name);
      }
    }

    public bool IsDerivedFrom(RXClass other) => other != null && other._type.IsAssignableFrom(_type);
  }

  public enum DistanceUnitFormat { Current = -1, Decimal = 2 }

  public static class Converter
  {
    public static double StringToDistance(string value) => StringToDistance(value, DistanceUnitFormat.Current);

    /// <summary>
    /// The units argument is ignored here, and only invariant-culture plain numbers parse, unlike
    /// the host, which reads distances in the given unit format.
    /// </summary>
    public static double StringToDistance(string value, DistanceUnitFormat units)
    {
      if (!double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double result))
        throw new Exception(ErrorStatus.InvalidInput);
      return result;
    }

    public static string DistanceToString(double value, DistanceUnitFormat units, int precision) =>
      value.ToString("F" + precision, CultureInfo.InvariantCulture);
  }
}
