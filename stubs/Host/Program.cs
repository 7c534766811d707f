// Example host: a console stand-in for the CAD program, doing the host's part and no more. It loads
// the add-in assemblies named on its command line, runs Initialize of each IExtensionApplication in
// them, then reads command names from standard input and runs the [CommandMethod] of that name (its
// prompts read the lines that follow), goes idle after each command, and at the end lists the
// drawing's entities.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

namespace AcadHost
{
  internal static class Program
  {
    private static int Main(string[] args)
    {
      Document doc = Core.Application.DocumentManager.Add("Drawing1.dwg");
      var commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
      var instances = new Dictionary<Type, object>();
      foreach (string path in args)
      {
        Type[] types;
        try
        {
          types = Assembly.LoadFrom(path).GetTypes();
        }
        catch (ReflectionTypeLoadException e)
        {
          types = e.Types.Where(t => t != null).ToArray();
        }
        foreach (Type type in types)
        {
          try
          {
            if (typeof(IExtensionApplication).IsAssignableFrom(type) && !type.IsAbstract)
              ((IExtensionApplication)Activator.CreateInstance(type)).Initialize();
            foreach (MethodInfo method in type.GetMethods())
            foreach (CommandMethodAttribute command in method.GetCustomAttributes<CommandMethodAttribute>())
              commands[command.GlobalName] = method;
          }
          catch (TypeLoadException)
          {
            // A type built on what can't run here (WPF's controls under Mono) can't be loaded; the others still run.
            Console.WriteLine("Not loaded here: " + type.FullName);
          }
        }
      }

      string line;
      while ((line = doc.Editor.Input.ReadLine()) != null)
      {
        string name = line.Trim();
        if (name == "") continue;
        Console.WriteLine("Command: " + name);
        if (!commands.TryGetValue(name, out MethodInfo method))
        {
          Console.WriteLine("Unknown command \"" + name + "\".");
          continue;
        }
        object target = null;
        if (!method.IsStatic && !instances.TryGetValue(method.DeclaringType, out target))
          instances[method.DeclaringType] = target = Activator.CreateInstance(method.DeclaringType);
        try
        {
          doc.ExecuteCommand(name, () => method.Invoke(target, null));
        }
        catch (TargetInvocationException e)
        {
          Console.WriteLine();
          Console.WriteLine("Command failed: " + e.InnerException.GetType().Name + " " + e.InnerException.Message.Split('\n')[0]);
          Console.WriteLine(e.InnerException.StackTrace);
        }
        Console.WriteLine();
        Core.Application.RaiseIdle();
      }

      Console.WriteLine("Entities in model space:");
      using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
      {
        var blockTable = (BlockTable)tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead);
        var modelSpace = (BlockTableRecord)tr.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForRead);
        foreach (ObjectId id in modelSpace) Console.WriteLine(id + " " + tr.GetObject(id, OpenMode.ForRead));
        tr.Commit();
      }
      return 0;
    }
  }
}
