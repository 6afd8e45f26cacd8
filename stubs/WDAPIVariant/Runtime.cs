// Stand-in for the WinDev runtime (WDAPIVariant: CClasseWDL, WDClasse) that the generated wrappers
// in WL call. The runtime and the component library DTSling.WDL it loads are not to be had;
// here a "library" is the set of classes in the namespace WDAPIVariant.DTSlingWDL, and a call goes
// to the method of the same name with the parameters queued since PrepareAppel.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace WDAPIVariant
{
    public class WDClasse
    {
        protected internal static int m_nIdentifier = -1;
    }

    public class CClasseWDL
    {
        private static readonly List<string> mcolLibraries = new List<string>();
        [ThreadStatic] private static List<object> mcolParams;
        private object moInstance;

        // Loads a library once and answers its identifier.
        public static int nInitWDL(string sPath, string sLibrary, int nFlags, int nVersion)
        {
            lock (mcolLibraries)
            {
                if (!mcolLibraries.Contains(sLibrary)) mcolLibraries.Add(sLibrary);
                return mcolLibraries.IndexOf(sLibrary) + 1;
            }
        }

        public static void PrepareAppel() => mcolParams = new List<object>();

        public static void AddParam(object oValue) => (mcolParams ?? (mcolParams = new List<object>())).Add(oValue);

        public void AlloueInstance(int nIdentifier, string sClass)
        {
            if (nIdentifier <= 0) throw new InvalidOperationException("The library is not loaded.");
            Type oType = typeof(CClasseWDL).Assembly.GetType("WDAPIVariant.DTSlingWDL." + sClass, true);
            moInstance = Activator.CreateInstance(oType);
        }

        public object AppelMethodeInstance(string sMethod, int nFlags)
        {
            object[] aArgs = (mcolParams ?? new List<object>()).ToArray();
            mcolParams = null;
            MethodInfo oMethod = moInstance.GetType().GetMethods()
                .FirstOrDefault(m => m.Name == sMethod && m.GetParameters().Length == aArgs.Length)
                ?? throw new MissingMethodException(moInstance.GetType().Name, sMethod);
            ParameterInfo[] aParams = oMethod.GetParameters();
            for (int i = 0; i < aArgs.Length; i++) aArgs[i] = Convert.ChangeType(aArgs[i], aParams[i].ParameterType);
            try
            {
                return oMethod.Invoke(moInstance, aArgs);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }
    }
}
