/*
 * Resolves Type objects by class name, either within a named assembly or across all cached
 * assemblies. Assemblies are cached by display name in a dictionary. One shared instance comes
 * from GetInstance, and the cache is filled from the current AppDomain on the first lookup of
 * either kind. It is rebuilt only when RefreshAssembliesList is called again. Named lookups that
 * miss the cache load the assembly and add it; unnamed lookups scan the public types of every
 * non-dynamic cached assembly.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Assembly = System.Reflection.Assembly;
using System.Threading;

namespace SimpleCoversheet.Controls.Utils
{
    public class CTypeLocator
    {
        #region "Attributes"

        /// <summary>
        /// Created on the first GetInstance call and reused afterwards.
        /// </summary>
        private static CTypeLocator m_ctlTypeLocator;

        /// <summary>
        /// Keys are full display names, such as a name followed by Version, Culture and
        /// PublicKeyToken. A short name like "Foo" therefore misses the snapshot entries, goes
        /// through Assembly.Load, and is then cached under "Foo".
        /// </summary>
        private Dictionary<string, Assembly> m_lstLoadedAssemblies;

        #endregion

        #region "Constructors"

        /// <summary>
        /// Private, so GetInstance is the only way to get an instance.
        /// </summary>
        private CTypeLocator()
        { }

        #endregion

        #region "Public methods"

        public static CTypeLocator GetInstance()
        {
            if (m_ctlTypeLocator == null)
                m_ctlTypeLocator = new CTypeLocator();

            return m_ctlTypeLocator;
        }

        /// <summary>
        /// A named lookup calls GetType(className) on that assembly, which needs the
        /// namespace-qualified name and yields null if absent. An empty or null assemblyName
        /// instead takes the first match from the name scan, whose order follows dictionary
        /// enumeration. The result is null when nothing matches.
        /// </summary>
        public Type GetTypeFromLoadedAssembly(string className, string assemblyName)
        {
            Type typeResult = null;

            if (m_lstLoadedAssemblies == null)
                RefreshAssembliesList();

            if (!String.IsNullOrEmpty(assemblyName))
            {
                Assembly assemblyLoaded = null;

                if (m_lstLoadedAssemblies.ContainsKey(assemblyName))
                {
                    assemblyLoaded = m_lstLoadedAssemblies[assemblyName];
                    typeResult = assemblyLoaded.GetType(className); 
                }
                else
                {
                    AppDomain appDomain = Thread.GetDomain();

                    // A failure to load propagates as an exception from Assembly.Load, and the
                    // cache is left unchanged.
                    assemblyLoaded = Assembly.Load(assemblyName, appDomain.Evidence);

                    if (assemblyLoaded != null)
                    {
                        typeResult = assemblyLoaded.GetType(className);
                        m_lstLoadedAssemblies.Add(assemblyName, assemblyLoaded);
                    }
                }
            }
            else
            {
                Type[] lstTypesFound = GetTypesWithNameFromLoadedAssemblies(className);

                if (lstTypesFound.Length > 0)
                    typeResult = lstTypesFound[0];
            }

            return typeResult;
        }

        /// <summary>
        /// Matches either the simple or the full name, so "CTypeLocator" and
        /// "SimpleCoversheet.Controls.Utils.CTypeLocator" both hit. Same-named types from different
        /// namespaces all appear, and an empty array means no match.
        /// </summary>
        public Type[] GetTypesWithNameFromLoadedAssemblies(string typeName)
        {
            List<Type> lstTypesResult = new List<Type>();
            
            if (m_lstLoadedAssemblies == null)                
                RefreshAssembliesList();

            foreach (KeyValuePair<string, Assembly> childAssembly in m_lstLoadedAssemblies)
            {
                // A dynamic assembly cannot list its exported types, so it is passed over.
                if (childAssembly.Value.IsDynamic)
                    continue;

                Type[] lstLoadedTypes = childAssembly.Value.GetExportedTypes();

                foreach (Type loadedType in lstLoadedTypes)
                {
                    if (loadedType.Name == typeName
                        || loadedType.FullName == typeName)
                    {
                        lstTypesResult.Add(loadedType);
                    }
                }
            }

            return lstTypesResult.ToArray();
        }

        /// <summary>
        /// Replaces the cache with a fresh snapshot, so entries added earlier under short names by
        /// Assembly.Load are dropped; for repeated display names the first assembly wins.
        /// </summary>
        public void RefreshAssembliesList()
        {
            m_lstLoadedAssemblies = new Dictionary<string, Assembly>();

            Assembly[] lstLoadedAssemblies = AppDomain.CurrentDomain.GetAssemblies();

            if (lstLoadedAssemblies != null)
            {
                for (int i = 0; i < lstLoadedAssemblies.Length; i++)
                {
                    string assemblyName = lstLoadedAssemblies[i].GetName().ToString();

                    if (!m_lstLoadedAssemblies.ContainsKey(assemblyName))
                    {
                        m_lstLoadedAssemblies.Add(assemblyName, lstLoadedAssemblies[i]);
                    }
                }
            }
        }

        #endregion
    }
}
