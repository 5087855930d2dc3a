/*
 * Entry point that loads every embedded ".dll" resource into memory as an assembly and serves
 * those assemblies from an AssemblyResolve handler, so they need not exist on disk. It then starts
 * App.Main and shows the message of any exception that escapes it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ReportGenerator
{
    public class StartUpProgram
    {
        /// <summary>
        /// WPF requires the main thread to be STA; the resolver must also be attached before
        /// App.Main touches types from the embedded assemblies.
        /// </summary>
        [STAThread]
        public static void Main()
        {
            Dictionary<string, Assembly> assemblies = new Dictionary<string, Assembly>();
            Assembly currentAssembly = Assembly.GetExecutingAssembly();
            // Keys are the full manifest resource names, while the resolver looks up "<simple
            // name>.dll", so only resources named exactly that way can be resolved.
            foreach (string assemblyName in currentAssembly.GetManifestResourceNames().Where(n => n.EndsWith(".dll")))
            {
                using (Stream stream = currentAssembly.GetManifestResourceStream(assemblyName))
                {
                    if (stream == null)
                        continue;

                    byte[] block = new byte[stream.Length];

                    stream.Read(block, 0, block.Length);

                    // Bytes that fail to load as an assembly are skipped without notice and can
                    // never be resolved.
                    try
                    {
                        assemblies.Add(assemblyName, Assembly.Load(block));
                    }
                    catch (System.Exception)
                    {

                    }
                }
            }

            // Attach to AssemblyResolve event
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                AssemblyName assemblyName = new AssemblyName(e.Name);
                string finalAssemblyName = $"{assemblyName.Name}.dll";

                if (assemblies.ContainsKey(finalAssemblyName))
                    return assemblies[finalAssemblyName];

                return null;
            };

            try
            {
                App.Main();
            }
            catch (System.Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message);
            }
        }
    }
}
