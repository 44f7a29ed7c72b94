/*
 * Builds a job from a JobTemplate by loading the named assembly from the application path, finding
 * the named class and trying up to three ways to construct it. A form blueprint path in the
 * template's settings selects a static CreateInstanceWithConfig first; without a path, or if that
 * yields nothing, a static CreateInstance is used, and without one the assembly's own
 * CreateInstance. Load and lookup failures are thrown as exceptions naming the job.
 */
using System;
using System.Reflection;

namespace Norlanor.Workflow
{
    public class JobFactory
    {        
        internal static IJob CreateJobFromTemplate(JobTemplate jt, Workflow parentWorkflow)
        {
            IJob newJob = null;            
            Assembly asm;

            try
            {
                // The path is AppPath and AssemblyName joined by plain concatenation, with no
                // separator added.
                asm = Assembly.LoadFrom(NorlanorCore.Instance.EnvironmentManager.AppPath + jt.AssemblyName);
            }
            catch (System.Exception ex)
            {
                throw new Exception(
                    string.Format("Failed to load Assembly: '{0}' for Job: '{1}'",jt.AssemblyName,jt.Name),ex);
            }
         
            Type type = asm.GetType(jt.ClassName);

            if (type == null)
            {
                throw new Exception(
                    string.Format(
                        "Failed to create find type : '{0}' for Job: '{1}'. Assembly was successfully loaded but could not locate the specified class.",
                            jt.ClassName, jt.Name));
            }

            string formDefinitionBlueprintPath = GetBlueprintPath(jt, parentWorkflow);

            MethodInfo methodInfo;
            if (!string.IsNullOrEmpty(formDefinitionBlueprintPath))
            {
                //attempt to create with blueprint
                methodInfo = getCreateInstanceWithConfigMethod(type);
                if (methodInfo != null)
                {
                    // Invoked with a null target because the method is static; a result that is
                    // not an IJob becomes null through as, which sends control to the fallbacks
                    // below.
                    newJob = methodInfo.Invoke(null, new object[] { jt.ClassName, jt.AssemblyName, formDefinitionBlueprintPath }) as IJob;
                }
            }

            // If CreateInstance exists but returns null, the assembly-level fallback is not tried
            // and the check below throws.
            if (newJob == null)
            {
                //attempt to create a job using IJob.CreateInstance
                methodInfo = getCreateInstanceMethod(type);
                if (methodInfo != null)
                {
                    newJob = methodInfo.Invoke(null, new object[] { jt.ClassName, jt.AssemblyName }) as IJob;
                }
                else
                {
                    //fallback to old method - create a job using Activator.CreateInstance
                    newJob = (IJob)asm.CreateInstance(jt.ClassName);
                }
            }

            if (newJob == null)
            {
                throw new Exception(
                    string.Format(
                        "Failed to create instance of class: '{0}' for Job: '{1}'. Assembly was successfully loaded but could not locate the specified class.",
                            jt.ClassName, jt.Name));
            }

            return newJob;
        }

        /// <summary>
        /// GetMethod with only Static and Public does not return static methods declared on base
        /// classes, so each base type is searched in turn, nearest first; null if none declares it.
        /// </summary>
        internal static MethodInfo getCreateInstanceMethod(Type jobType)
        {
            Type bt = jobType;
            MethodInfo mi = null;
            while (bt != null)                
            {
                //to keep it simple first search for the Shared/Static Method  "CreateInstance".
                mi = bt.GetMethod("CreateInstance", BindingFlags.Static | BindingFlags.Public);
                if (mi != null)
                {
                    break;
                }
                bt = bt.BaseType;
            }

            return mi;
        }

        internal static MethodInfo getCreateInstanceWithConfigMethod(Type jobType)
        {
            Type bt = jobType;
            MethodInfo mi = null;
            while (bt != null)
            {
                //to keep it simple first search for the Shared/Static Method  "CreateInstanceWithConfig".
                mi = bt.GetMethod("CreateInstanceWithConfig", BindingFlags.Static | BindingFlags.Public);
                if (mi != null)
                {
                    break;
                }

                bt = bt.BaseType;
            }

            return mi;
        }

        /// <summary>
        /// Returns the value of the first setting named formblueprintfile in any letter case, or an
        /// empty string when there is none, which skips the blueprint route.
        /// </summary>
        internal static string GetBlueprintPath(JobTemplate jt, Workflow parentWorkflow)
        {
            string sDefPath = string.Empty;
            foreach (SettingTemplate st in jt.SettingTemplateList.SettingTemplates)
            {
                if (st.Name.Equals("formblueprintfile",StringComparison.InvariantCultureIgnoreCase))
                {
                    sDefPath = st.ValueString;
                    break;
                }
            }

            return sDefPath;
        }
    }
}
