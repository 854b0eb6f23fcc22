// Stand-in for the host platform's plug-in registry (Jade.Core.Plugins, ProspectDirector.Core.Plugins).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Jade.Logging;
using ProspectDirector.Core.Plugins;

namespace ProspectDirector.Core.Plugins
{
    public abstract class PluginBase
    {
        protected PluginBase(string id, string name, string description)
        {
            Id = id;
            Name = name;
            Description = description;
        }

        public string Id { get; }
        public string Name { get; }
        public string Description { get; }
        public Version MinPlatform { get; protected set; }
        public Version MaxPlatform { get; protected set; }
        public bool IsEnabled { get; protected set; }

        protected abstract void InitPlugin();

        internal void Init() => InitPlugin();
    }
}

namespace Jade.Core.Plugins
{
    public static class PluginRegistry
    {
        private static readonly ILog Log = LogManager.GetLogger<PluginBase>();
        private static readonly List<PluginBase> Plugins = new List<PluginBase>();

        /// <summary>Creates and starts every plug-in class of the assemblies.</summary>
        public static void Load(IEnumerable<Assembly> assemblies)
        {
            foreach (var type in assemblies.Where(a => a.GetReferencedAssemblies().Any(r => r.Name == typeof(PluginBase).Assembly.GetName().Name))
                .SelectMany(a => a.GetTypes()).Where(t => !t.IsAbstract && typeof(PluginBase).IsAssignableFrom(t)))
            {
                var plugin = (PluginBase)Activator.CreateInstance(type, true);
                Plugins.Add(plugin);
                try
                {
                    plugin.Init();
                }
                catch (Exception e)
                {
                    Log.Error("Plug-in " + plugin.Id + " failed to start.", e);
                }
            }
        }

        public static T GetPlugin<T>() where T : PluginBase => Plugins.OfType<T>().FirstOrDefault();
    }
}
