/*
 * Creates objects by type name from an assembly loaded either by file path or by assembly name,
 * and adds an extension that turns an assembly's CodeBase into a file path. Both public creators
 * share CreateInstanceFromAssembly, which scans the assembly's types in order and instantiates the
 * first whose short or full name matches. Both creators log any exception and return null.
 */
using System;
using System.Linq;
using System.Reflection;

namespace Brimeto.LandSurveyMobile.Common
{
  public static class ReflectionMethods
  {
    public static object CreateInstanceFromAssemblyPath(string assemblyPath, string typeName)
    {
      try
      {
        Assembly asm = Assembly.LoadFrom(assemblyPath);
        return CreateInstanceFromAssembly(asm, typeName);
      }
      catch (Exception e)
      {
        LoggingClient.Log(Severity.Error, "CreateInstance from assembly \"" + assemblyPath + "\" failed:\r\n" + e.Message);
      }
      return null;
    }
    public static object CreateInstanceFromAssemblyName(string assemblyName, string typeName)
    {
      try
      {
        Assembly asm = Assembly.Load(assemblyName);
        return CreateInstanceFromAssembly(asm, typeName);
      }
      catch (Exception e)
      {
        LoggingClient.Log(Severity.Error, "CreateInstance from assembly \"" + assemblyName + "\" failed:\r\n" + e.Message);
      }
      return null;
    }
    /// <summary>
    /// Returns the first match, so when two types share a short name in different namespaces, the
    /// one listed earlier wins. No match gives null. A type without a public parameterless
    /// constructor makes CreateInstance throw, which the callers log.
    /// </summary>
    private static object CreateInstanceFromAssembly(Assembly assembly, string typeName)
    {
      if (assembly != null)
      {
        Type[] types = assembly.GetTypes();
        for (int i = 0; i < types.Length; i++)
        {
          Type type = types[i];
          if (type.Name == typeName || type.FullName == typeName)
          {
            return assembly.CreateInstance(type.FullName);
          }
        }
      }
      return null;
    }
  }
  public static class AssemblyExtension
  {
    public static string GetCorrectedAssemblyPath(this Assembly asm)
    {
      string path = asm.GetName().CodeBase;
      // "file:///" is followed by the path: on Windows its drive or root, elsewhere the path
      // after its root, which is kept.
      if (path.Contains("file:///"))
        path = path.Replace("file:///", System.IO.Path.DirectorySeparatorChar == '/' ? "/" : "");
      return path;
    }
  }
}
