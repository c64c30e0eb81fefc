/*
 * Loads an assembly from a file path and instantiates the first type in it that either implements
 * a given interface or has a given type as its immediate base class. Both methods follow the same
 * path: check the path string, check that the file exists, load it with Assembly.LoadFrom, scan
 * GetTypes in order and create the match through its parameterless constructor. The listed load
 * and security failures are wrapped in SolrivexCommonException with the path in the message.
 * Exceptions of other types propagate unchanged. When no type matches, the caller gets null.
 */
using System;
using System.IO;
using System.Reflection;
using Solrivex.Common;

namespace Solrivex.Reflection
{
    /// <summary>
    /// Static helper class containing methods for Assembly handling and inspection.
    /// </summary>
    public static class AssemblyHelper
    {
        /// <summary>
        /// Creates an instance of an object that implements the given Interface.
        /// </summary>
        /// <param name="assemblyPath">Path to the assembly</param>
        /// <param name="interfaceType">Type of the Interface</param>
        /// <returns>The created object</returns>
        public static object CreateObjectImplementingInterface(string assemblyPath, Type interfaceType)
        {
            // A null or empty path is rejected before any file access, so callers always get a
            // SolrivexCommonException rather than an argument error from the file system.
            if ((null == assemblyPath) || (0 == assemblyPath.Length))
                throw new SolrivexCommonException("Fehler beim Laden des Assemblies, es wurde kein AssemblyPath angegeben!");

            // The existence check runs before loading, so a missing file gets its own message
            // instead of the generic load error built below.
            if (!File.Exists(assemblyPath))
                throw new SolrivexCommonException(String.Format("Fehler beim Laden des Assemblies '{0}', Assembly wurde existiert nicht!", assemblyPath));

            // The message is built once and shared by every catch block, so each wrapped failure
            // names the same path.
            string errorMessage = String.Format("Fehler beim Laden des Assemblies '{0}'!", assemblyPath);

            try
            {
                Assembly assembly = Assembly.LoadFrom(assemblyPath);
                // Types are tested in the order GetTypes returns them, and the first match wins;
                // any later matching types are ignored.
                foreach (Type assemblyType in assembly.GetTypes())
                {
                    // GetInterfaces also lists interfaces that are inherited or implemented by
                    // base classes, so a class whose base class implements interfaceType matches
                    // too.
                    foreach (Type currentInterfaceType in assemblyType.GetInterfaces())
                    {
                        // This is exact type equality: a type implementing IList<int> matches
                        // IList<int> but not the open IList<>.
                        if (currentInterfaceType == interfaceType)
                        {
                            // Returning here leaves both loops at once. The type needs a
                            // constructor that Activator can call without arguments.
                            return Activator.CreateInstance(assemblyType);
                        }
                    }
                }
            }
            catch (ArgumentNullException argEx)
            {
                throw new SolrivexCommonException(errorMessage, argEx);
            }
            catch (System.IO.FileNotFoundException fEx)
            {
                throw new SolrivexCommonException(errorMessage, fEx);
            }
            catch (System.BadImageFormatException bEx)
            {
                throw new SolrivexCommonException(errorMessage, bEx);
            }
            catch (AppDomainUnloadedException appEx)
            {
                throw new SolrivexCommonException(errorMessage, appEx);
            }
            catch (System.Security.SecurityException sEx)
            {
                throw new SolrivexCommonException(errorMessage, sEx);
            }
            catch (System.IO.FileLoadException fEx)
            {
                throw new SolrivexCommonException(errorMessage, fEx);
            }

            // This is reached when no type matches, including when the assembly defines no types.
            return null;
        }

        /// <summary>
        /// Creates an object having the given base type as the direct base type.
        /// </summary>
        /// <param name="assemblyPath">Path to the assembly</param>
        /// <param name="baseType">Type of the direct base type</param>
        /// <returns>The created object</returns>
        public static object CreateObjectHavingDirectBaseType(string assemblyPath, Type baseType)
        {
            if ((null == assemblyPath) || (0 == assemblyPath.Length))
                throw new SolrivexCommonException("Fehler beim Laden des Assemblies, es wurde kein AssemblyPath angegeben!");

            if (!File.Exists(assemblyPath))
                throw new SolrivexCommonException(String.Format("Fehler beim Laden des Assemblies '{0}', Assembly wurde existiert nicht!", assemblyPath));


            string errorMessage = String.Format("Fehler beim Laden des Assemblies '{0}'!", assemblyPath);
            object createdObject = null;

            try
            {
                Assembly assembly = Assembly.LoadFrom(assemblyPath);
                foreach (Type assemblyType in assembly.GetTypes())
                {
                    // BaseType is only the immediate parent. If B derives from A and C derives
                    // from B, searching for A finds B but never C.
                    if (assemblyType.BaseType == baseType)
                    {
                        createdObject = Activator.CreateInstance(assemblyType);
                        // The break keeps the first match in GetTypes order, as the interface
                        // variant does with its early return.
                        break;
                    }
                }
            }
            catch (ArgumentNullException argEx)
            {
                throw new SolrivexCommonException(errorMessage, argEx);
            }
            catch (System.IO.FileNotFoundException fEx)
            {
                throw new SolrivexCommonException(errorMessage, fEx);
            }
            catch (System.BadImageFormatException bEx)
            {
                throw new SolrivexCommonException(errorMessage, bEx);
            }
            catch (AppDomainUnloadedException appEx)
            {
                throw new SolrivexCommonException(errorMessage, appEx);
            }
            catch (System.Security.SecurityException sEx)
            {
                throw new SolrivexCommonException(errorMessage, sEx);
            }
            catch (System.IO.FileLoadException fEx)
            {
                throw new SolrivexCommonException(errorMessage, fEx);
            }

            // This stays null when no type has baseType as its direct parent.
            return createdObject;
        }
    }
}
