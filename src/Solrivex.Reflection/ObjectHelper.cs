using System;
using Solrivex.Common;

namespace Solrivex.Reflection
{
    /// <summary>
    /// Static helper class containing methods for Object handling and inspection.
    /// </summary>
    public static class ObjectHelper
    {
        /// <summary>
        /// Checks whether the object implements the given Interface.
        /// </summary>
        /// <param name="o">The Object that will be checked</param>
        /// <param name="interfaceType">Type of the Interface</param>
        /// <returns>Returns true if the object implements the interface, 
        /// otherwise it returns false</returns>
        public static bool ImplementsInterface(object o, Type interfaceType)
        {
            // A null object never implements anything, so false is returned without inspecting
            // interfaceType.
            if (null != o)
            {
                try
                {
                    Type[] interfaces = o.GetType().GetInterfaces();
                    if ((null != interfaces) && (0 < interfaces.Length))
                    {
                        // GetInterfaces also lists interfaces inherited from base classes and
                        // other interfaces, so indirect implementations are found too.
                        foreach (Type implementedInterface in interfaces)
                        {
                            // Exact type equality only; a generic interface definition does not
                            // match its constructed forms.
                            if (implementedInterface == interfaceType)
                                return true;
                        }//foreach
                    }//if
                }
                catch (System.Reflection.TargetInvocationException tiEx)
                {
                    throw new SolrivexCommonException("Fehler bei der Prüfung der Interface-Implementierung!", tiEx);
                }
            }
            return false;
        }
    }
}
