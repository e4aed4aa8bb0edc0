using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// Resolves the actions of a project among the built-in actions (by type name) and the custom
    /// action assemblies (by full type name).
    /// </summary>
    internal static class ActionAssemblyManager
    {
        private static readonly List<Assembly> sAssemblies = [];

        /// <summary>Loads the assemblies of <paramref name="folder"/>, resolving their references through <paramref name="resolver"/>.</summary>
        internal static void LoadGlobalReferences(string folder, ResolveEventHandler resolver)
        {
            AppDomain.CurrentDomain.AssemblyResolve -= resolver;
            AppDomain.CurrentDomain.AssemblyResolve += resolver;
            if (Directory.Exists(folder))
            {
                foreach (string file in Directory.GetFiles(folder, "*.dll"))
                {
                    Assembly assembly = Assembly.LoadFrom(file);
                    if (!sAssemblies.Contains(assembly))
                    {
                        sAssemblies.Add(assembly);
                    }
                }
            }
        }

        /// <summary>Gives each action of <paramref name="project"/> its action object; those that can't be resolved are in <paramref name="errorInfo"/>.</summary>
        internal static void SetCurrentProject(UpdateProject project, out ActionLoadErrorInfo errorInfo)
        {
            errorInfo = new ActionLoadErrorInfo();
            foreach (ProjectActionList actionList in project.ActionLists)
            {
                for (int i = 0; i < actionList.ActionBuilders.Count; ++i)
                {
                    ActionBuilder builder = actionList.ActionBuilders[i];
                    Type type = typeof(UpdateAction).Assembly.GetType(typeof(UpdateAction).Namespace + "." + builder.TypeName)
                        ?? sAssemblies.Select(assembly => assembly.GetType(builder.TypeName ?? string.Empty)).FirstOrDefault(t => t is not null);
                    if ((type is null) || type.IsAbstract || !typeof(UpdateAction).IsAssignableFrom(type))
                    {
                        errorInfo.Errors[(actionList, i)] = string.Format(CultureInfo.CurrentCulture, "{0}, action {1}: the action type '{2}' could not be found.", actionList.Name, i + 1, builder.TypeName);
                        continue;
                    }

                    builder.Action = (UpdateAction)Activator.CreateInstance(type);
                    foreach (KeyValuePair<string, string> setting in builder.Settings)
                    {
                        builder.Action.Settings[setting.Key] = setting.Value;
                    }
                }
            }
        }
    }

    /// <summary>The actions of a project that could not be resolved.</summary>
    internal class ActionLoadErrorInfo
    {
        internal Dictionary<(ProjectActionList List, int Index), string> Errors { get; } = [];

        internal bool HasErrors => Errors.Count > 0;

        /// <summary>The error of an action; null when it has none.</summary>
        internal string GetErrorText(ProjectActionList actionList, int index)
        {
            return Errors.TryGetValue((actionList, index), out string text) ? text : null;
        }
    }
}
