// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): multiline text, text
// justification and fields; only the members the add-ins call. A field evaluates the codes
// %<\_ObjId n>%, %<\AcObjProp Object(n).Property \f "format">% and %<\AcExpr (arithmetic) \f "format">%
// of its owner's text; what it cannot evaluate shows as ####, as in the host.
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public enum AttachmentPoint
  {
    TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6,
    BottomLeft = 7, BottomCenter = 8, BottomRight = 9, BaseLeft = 10, BaseCenter = 11, BaseRight = 12,
    BaseAlign = 13, BottomAlign = 14, MiddleAlign = 15, TopAlign = 16, BaseFit = 17, BottomFit = 18,
    MiddleFit = 19, TopFit = 20, BaseMid = 21, BottomMid = 22, MiddleMid = 23, TopMid = 24,
  }

  public partial class DBText
  {
    private AttachmentPoint _justify = AttachmentPoint.BaseLeft;

    /// <summary>Sets the horizontal and vertical modes that the justification stands for.</summary>
    public AttachmentPoint Justify
    {
      get => _justify;
      set
      {
        _justify = value;
        int v = (int)value;
        if (v <= 9)
        {
          HorizontalMode = (TextHorizontalMode)((v - 1) % 3);
          VerticalMode = (TextVerticalMode)(3 - (v - 1) / 3);
        }
        else if (v <= 12)
        {
          HorizontalMode = (TextHorizontalMode)(v - 10);
          VerticalMode = TextVerticalMode.TextBase;
        }
        else
        {
          HorizontalMode = new[] { TextHorizontalMode.TextAlign, TextHorizontalMode.TextFit, TextHorizontalMode.TextMid }[(v - 13) / 4];
          VerticalMode = (TextVerticalMode)((v - 13) % 4);
        }
      }
    }

    internal override string FieldText => TextString;
  }

  public partial class MText : Entity
  {
    public string Contents { get; set; } = "";
    public Point3d Location { get; set; }
    public double Rotation { get; set; }
    public double TextHeight { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public AttachmentPoint Attachment { get; set; } = AttachmentPoint.TopLeft;

    internal override string FieldText => Contents;

    public override string ToString() => base.ToString() + " \"" + ShownText + "\" at " + Location + " attachment=" + Attachment;
  }

  public abstract partial class DBObject
  {
    private ObjectId _fieldId;

    /// <summary>The text that may hold field codes (text entities), else null.</summary>
    internal virtual string FieldText => null;

    /// <summary>The text as shown: with its fields' values once they are evaluated.</summary>
    internal string ShownText => (_fieldId.GetObject() as Field)?.Value ?? FieldText;

    public bool HasFields => FieldText != null && FieldText.Contains("%<\\");

    /// <summary>The id of the field that holds the object's field codes.</summary>
    public ObjectId GetField()
    {
      if (!HasFields) throw new Runtime.Exception(ErrorStatus.KeyNotFound);
      if (_fieldId.IsNull)
      {
        var field = new Field();
        _fieldId = Database.AddDBObject(field);
        field.OwnerId = ObjectId;
      }
      return _fieldId;
    }
  }

  public partial class Field : DBObject
  {
    /// <summary>The owner's text with every field code replaced by its value; null until evaluated.</summary>
    public string Value { get; private set; }

    public void Evaluate()
    {
      string text = OwnerId.GetObject()?.FieldText ?? "";
      // The innermost code is the one whose end comes first.
      for (int end = text.IndexOf(">%", StringComparison.Ordinal); end >= 0; end = text.IndexOf(">%", StringComparison.Ordinal))
      {
        int start = text.LastIndexOf("%<\\", end, StringComparison.Ordinal);
        if (start < 0) break;
        text = text.Substring(0, start) + EvaluateCode(text.Substring(start + 3, end - start - 3)) + text.Substring(end + 2);
      }
      Value = text;
    }

    private string EvaluateCode(string code)
    {
      Match m = Regex.Match(code, @"^_ObjId (\d+)$");
      if (m.Success) return m.Groups[1].Value;
      m = Regex.Match(code, @"^AcObjProp Object\((\d+)\)\.(\w+)(?: \\f ""(.*)"")?$");
      if (m.Success && Database.Lookup(long.Parse(m.Groups[1].Value)) is DBObject obj && Property(obj, m.Groups[2].Value) is double value)
        return Format(value, m.Groups[3].Value);
      m = Regex.Match(code, @"^AcExpr (.*?)(?: \\f ""(.*)"")?$");
      if (m.Success && new Arithmetic(m.Groups[1].Value).TryEvaluate(out double result))
        return Format(result, m.Groups[2].Value);
      return "####";
    }

    /// <summary>An object property by its automation name: the lengths of curves, and Area.</summary>
    private static double? Property(DBObject obj, string name)
    {
      if (obj is Curve curve && (name == "Length" || name == "ArcLength" || name == "Circumference"))
        return curve.GetDistanceAtParameter(curve.EndParam) - curve.GetDistanceAtParameter(curve.StartParam);
      return name == "Area" ? obj.GetType().GetProperty("Area")?.GetValue(obj) as double? : null;
    }

    /// <summary>Formats as %lu2 (decimal) does, with %prN decimals (else 4), %ctN[factor] and %ps[prefix,suffix].</summary>
    private static string Format(double value, string format)
    {
      Match factor = Regex.Match(format, @"%ct\d\[([^\]]*)\]");
      if (factor.Success) value *= double.Parse(factor.Groups[1].Value, CultureInfo.InvariantCulture);
      Match precision = Regex.Match(format, @"%pr(\d+)");
      string text = value.ToString("F" + (precision.Success ? precision.Groups[1].Value : "4"), CultureInfo.InvariantCulture);
      Match ps = Regex.Match(format, @"%ps\[([^,\]]*),([^\]]*)\]");
      return ps.Success ? ps.Groups[1].Value + text + ps.Groups[2].Value : text;
    }

    /// <summary>Numbers with + - * / ^ and brackets.</summary>
    private sealed class Arithmetic
    {
      private readonly string _s;
      private int _i;

      public Arithmetic(string s) { _s = s.Replace(" ", ""); }

      public bool TryEvaluate(out double value)
      {
        try
        {
          value = Sum();
          return _i == _s.Length && !double.IsNaN(value) && !double.IsInfinity(value);
        }
        catch (FormatException)
        {
          value = 0;
          return false;
        }
      }

      private bool Next(char c)
      {
        if (_i >= _s.Length || _s[_i] != c) return false;
        _i++;
        return true;
      }

      private double Sum()
      {
        double v = Product();
        while (true)
          if (Next('+')) v += Product();
          else if (Next('-')) v -= Product();
          else return v;
      }

      private double Product()
      {
        double v = Power();
        while (true)
          if (Next('*')) v *= Power();
          else if (Next('/')) v /= Power();
          else return v;
      }

      private double Power()
      {
        double v = Unary();
        return Next('^') ? Math.Pow(v, Power()) : v;
      }

      private double Unary()
      {
        if (Next('-')) return -Unary();
        if (Next('('))
        {
          double v = Sum();
          if (!Next(')')) throw new FormatException();
          return v;
        }
        int start = _i;
        while (_i < _s.Length && (char.IsDigit(_s[_i]) || _s[_i] == '.' || _s[_i] == 'E' || _s[_i] == 'e' ||
                                  (_i > start && (_s[_i] == '+' || _s[_i] == '-') && (_s[_i - 1] == 'E' || _s[_i - 1] == 'e'))))
          _i++;
        return double.Parse(_s.Substring(start, _i - start), NumberStyles.Float, CultureInfo.InvariantCulture);
      }
    }
  }
}
