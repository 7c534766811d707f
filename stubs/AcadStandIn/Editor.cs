// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.EditorInput): the command line's prompts
// and jigs; only the members the add-ins call. Where the host would ask the user, the answer is read
// as one line from Editor.Input (standard input in the example host, a string in tests): an empty
// line is Enter, "*Cancel*" or the end of the input is Esc.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
  public enum PromptStatus { None = 5000, OK = 5100, Modeless = 5027, Other = 5028, Error = -5001, Cancel = -5002, Keyword = -5005 }

  public partial class Editor
  {
    internal Editor(Document document) { Document = document; }

    public Document Document { get; }

    /// <summary>Stand-in only: where the user's answers come from.</summary>
    public TextReader Input { get; set; } = Console.In;

    /// <summary>Stand-in only: where the command line's text goes.</summary>
    public TextWriter Output { get; set; } = Console.Out;

    /// <summary>Set when a prompt of the running command was cancelled.</summary>
    internal bool Cancelled { get; set; }

    public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;

    public void WriteMessage(string message) => Output.Write(message);

    public void WriteMessage(string message, params object[] parameter) => Output.Write(message, parameter);

    /// <summary>Shows a prompt and reads the answer: null for Esc, "" for Enter.</summary>
    internal string Ask(string message)
    {
      Output.Write(message);
      string line = Input.ReadLine();
      if (line == null || line.Trim() == "*Cancel*")
      {
        Output.WriteLine("*Cancel*");
        Cancelled = true;
        return null;
      }
      Output.WriteLine(line);
      return line.Trim();
    }

    /// <summary>
    /// Only absolute X,Y or X,Y,Z with a point for decimals is read, with Z 0 when two values are
    /// given; relative (@) and polar (&lt;) input, which AutoCAD accepts, is refused here.
    /// </summary>
    internal static bool TryParsePoint(string text, out Point3d point)
    {
      double[] c = new double[3];
      string[] parts = text.Split(',');
      point = Point3d.Origin;
      if (parts.Length < 2 || parts.Length > 3) return false;
      for (int i = 0; i < parts.Length; i++)
        if (!double.TryParse(parts[i], NumberStyles.Float, CultureInfo.InvariantCulture, out c[i])) return false;
      point = new Point3d(c[0], c[1], c[2]);
      return true;
    }

    public PromptResult GetString(PromptStringOptions options)
    {
      string answer = Ask(options.Message);
      if (answer == null) return new PromptResult(PromptStatus.Cancel, null);
      if (answer == "" && options.UseDefaultValue) answer = options.DefaultValue;
      if (!options.AllowSpaces && answer.Contains(' ')) answer = answer.Substring(0, answer.IndexOf(' '));
      return new PromptResult(PromptStatus.OK, answer);
    }

    public PromptIntegerResult GetInteger(PromptIntegerOptions options)
    {
      while (true)
      {
        string answer = Ask(options.Message);
        if (answer == null) return new PromptIntegerResult(PromptStatus.Cancel, 0);
        if (answer == "" && options.UseDefaultValue) return new PromptIntegerResult(PromptStatus.OK, options.DefaultValue);
        if (answer == "" && options.AllowNone) return new PromptIntegerResult(PromptStatus.None, 0);
        string refusal = CheckNumber(answer, options, out double value);
        if (refusal == null && value % 1 == 0 && Math.Abs(value) <= int.MaxValue)
          return new PromptIntegerResult(PromptStatus.OK, (int)value);
        WriteMessage(refusal ?? "\nRequires an integer value.");
      }
    }

    public PromptDoubleResult GetDouble(PromptDoubleOptions options)
    {
      while (true)
      {
        string answer = Ask(options.Message);
        if (answer == null) return new PromptDoubleResult(PromptStatus.Cancel, 0);
        if (answer == "" && options.UseDefaultValue) return new PromptDoubleResult(PromptStatus.OK, options.DefaultValue);
        if (answer == "" && options.AllowNone) return new PromptDoubleResult(PromptStatus.None, 0);
        string refusal = CheckNumber(answer, options, out double value);
        if (refusal == null) return new PromptDoubleResult(PromptStatus.OK, value);
        WriteMessage(refusal);
      }
    }

    /// <summary>The host's refusal of a typed number, or null when the number is allowed.</summary>
    private static string CheckNumber(string answer, PromptNumericalOptions options, out double value)
    {
      if (!double.TryParse(answer, NumberStyles.Float, CultureInfo.InvariantCulture, out value)) return "\nRequires numeric value.";
      if (value == 0 && !options.AllowZero) return "\nValue must be nonzero.";
      if (value < 0 && !options.AllowNegative) return "\nValue must be positive.";
      return null;
    }

    public PromptResult GetKeywords(PromptKeywordOptions options)
    {
      while (true)
      {
        string answer = Ask(options.FullMessage);
        if (answer == null) return new PromptResult(PromptStatus.Cancel, null);
        if (answer == "" && options.Keywords.Default != null) return new PromptResult(PromptStatus.OK, options.Keywords.Default);
        if (answer == "" && options.AllowNone) return new PromptResult(PromptStatus.None, null);
        // A typed answer picks the first keyword that it begins, ignoring case, whereas AutoCAD
        // accepts the whole keyword or its capital letters.
        string keyword = options.Keywords.Match(answer);
        if (keyword != null) return new PromptResult(PromptStatus.OK, keyword);
        WriteMessage("\nInvalid option keyword.");
      }
    }

    public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));

    public PromptPointResult GetPoint(PromptPointOptions options)
    {
      while (true)
      {
        string answer = Ask(options.FullMessage);
        if (answer == null) return new PromptPointResult(PromptStatus.Cancel, Point3d.Origin);
        if (answer == "" && options.AllowNone) return new PromptPointResult(PromptStatus.None, Point3d.Origin);
        if (TryParsePoint(answer, out Point3d point)) return new PromptPointResult(PromptStatus.OK, point);
        string keyword = options.Keywords.Match(answer);
        if (keyword != null) return new PromptPointResult(PromptStatus.Keyword, Point3d.Origin) { StringResult = keyword };
        WriteMessage("\nPoint or option keyword required.");
      }
    }

    /// <summary>
    /// Each answer is one pick: the jig samples it, then updates (or draws) itself once; a pick ends
    /// the drag with OK, Enter with None and Esc with Cancel.
    /// </summary>
    public PromptResult Drag(Jig jig)
    {
      var prompts = new JigPrompts(this);
      // Sampler runs once per Drag here, and Refresh follows even when it returns NoChange,
      // whereas AutoCAD samples again at every cursor move and redraws only on a change.
      SamplerStatus sampled = jig.Sampler(prompts);
      if (sampled == SamplerStatus.Cancel || prompts.LastStatus == PromptStatus.Cancel)
        return new PromptResult(PromptStatus.Cancel, null);
      if (prompts.LastStatus != PromptStatus.OK) return new PromptResult(prompts.LastStatus, null);
      jig.Refresh();
      return new PromptResult(PromptStatus.OK, null);
    }
  }

  public abstract partial class PromptOptions
  {
    protected PromptOptions(string message) { Message = message; }

    public string Message { get; set; }

    public bool AppendKeywordsToMessage { get; set; }

    public KeywordCollection Keywords { get; } = new KeywordCollection();

    /// <summary>The message with the keywords and the default, as the host shows it.</summary>
    internal string FullMessage => !AppendKeywordsToMessage || Keywords.Count == 0
      ? Message
      : Message.TrimEnd(' ', ':') + " [" + string.Join("/", Keywords) + "]" +
        (Keywords.Default != null ? " <" + Keywords.Default + ">" : "") + ": ";
  }

  public partial class KeywordCollection : List<string>
  {
    public string Default { get; set; }

    /// <summary>The keyword that the answer abbreviates, or null.</summary>
    internal string Match(string answer) =>
      answer == "" ? null : this.FirstOrDefault(k => k.StartsWith(answer, StringComparison.OrdinalIgnoreCase));
  }

  public abstract partial class PromptEditorOptions : PromptOptions
  {
    protected PromptEditorOptions(string message) : base(message) { }
  }

  public abstract partial class PromptNumericalOptions : PromptEditorOptions
  {
    protected PromptNumericalOptions(string message) : base(message) { }

    public bool AllowNegative { get; set; } = true;
    public bool AllowZero { get; set; } = true;
    public bool AllowNone { get; set; }
    public bool UseDefaultValue { get; set; }
  }

  public partial class PromptIntegerOptions : PromptNumericalOptions
  {
    public PromptIntegerOptions(string message) : base(message) { }

    public int DefaultValue { get; set; }
  }

  public partial class PromptDoubleOptions : PromptNumericalOptions
  {
    public PromptDoubleOptions(string message) : base(message) { }

    public double DefaultValue { get; set; }
  }

  public partial class PromptStringOptions : PromptEditorOptions
  {
    public PromptStringOptions(string message) : base(message) { }

    public string DefaultValue { get; set; } = "";
    public bool AllowSpaces { get; set; } = true;
    public bool UseDefaultValue { get; set; }
  }

  public partial class PromptKeywordOptions : PromptEditorOptions
  {
    public PromptKeywordOptions(string message) : base(message) { AppendKeywordsToMessage = true; }

    public bool AllowNone { get; set; }
  }

  public abstract partial class PromptCornerOptions : PromptEditorOptions
  {
    protected PromptCornerOptions(string message) : base(message) { }

    public bool AllowNone { get; set; }
  }

  public partial class PromptPointOptions : PromptCornerOptions
  {
    public PromptPointOptions(string message) : base(message) { }
  }

  public partial class PromptResult
  {
    internal PromptResult(PromptStatus status, string stringResult)
    {
      Status = status;
      StringResult = stringResult;
    }

    public PromptStatus Status { get; }

    public string StringResult { get; internal set; }
  }

  public partial class PromptPointResult : PromptResult
  {
    internal PromptPointResult(PromptStatus status, Point3d value) : base(status, null) { Value = value; }

    public Point3d Value { get; }
  }

  public partial class PromptIntegerResult : PromptResult
  {
    internal PromptIntegerResult(PromptStatus status, int value) : base(status, null) { Value = value; }

    public int Value { get; }
  }

  public partial class PromptDoubleResult : PromptResult
  {
    internal PromptDoubleResult(PromptStatus status, double value) : base(status, null) { Value = value; }

    public double Value { get; }
  }

  public enum SamplerStatus { OK = 0, NoChange = 1, Cancel = 2 }

  [Flags]
  public enum UserInputControls
  {
    GovernedByOrthoMode = 1,
    NullResponseAccepted = 2,
    NoNegativeResponseAccepted = 64,
    Accept3dCoordinates = 128,
    AnyBlankTerminatesInput = 512,
    InitialBlankTerminatesInput = 1024,
    GovernedByUCSDetect = 4096,
    NoZDirectionOrtho = 8192,
    UseBasePointElevation = 32768,
  }

  public abstract partial class Jig
  {
    protected internal abstract SamplerStatus Sampler(JigPrompts prompts);

    /// <summary>Shows the jig's current state: EntityJig updates its entity, DrawJig draws itself.</summary>
    internal abstract void Refresh();
  }

  public abstract partial class EntityJig : Jig
  {
    protected EntityJig(Entity entity) { Entity = entity; }

    protected Entity Entity { get; }

    protected internal abstract bool Update();

    internal override void Refresh() => Update();
  }

  public abstract partial class DrawJig : Jig
  {
    protected internal abstract bool WorldDraw(GraphicsInterface.WorldDraw draw);

    internal override void Refresh() => WorldDraw(new GraphicsInterface.WorldDraw { IsDragging = true });
  }

  public partial class JigPrompts
  {
    private readonly Editor _editor;

    internal JigPrompts(Editor editor) { _editor = editor; }

    internal PromptStatus LastStatus { get; private set; } = PromptStatus.Cancel;

    public PromptPointResult AcquirePoint(JigPromptPointOptions options)
    {
      // Only the message is passed on: the UserInputControls, base point and keywords of the
      // options are ignored, and Enter always gives None, whereas AutoCAD honours these options in
      // a jig.
      PromptPointResult result = _editor.GetPoint(new PromptPointOptions(options.Message) { AllowNone = true });
      LastStatus = result.Status;
      return result;
    }
  }

  public abstract partial class JigPromptOptions : PromptOptions
  {
    protected JigPromptOptions(string message) : base(message) { }

    public UserInputControls UserInputControls { get; set; }
  }

  public abstract partial class JigPromptGeometryOptions : JigPromptOptions
  {
    protected JigPromptGeometryOptions(string message) : base(message) { }

    public bool UseBasePoint { get; set; }
    public Point3d BasePoint { get; set; }
  }

  public partial class JigPromptPointOptions : JigPromptGeometryOptions
  {
    public JigPromptPointOptions(string message) : base(message) { }
  }
}
