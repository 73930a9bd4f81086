/*
 * Lists every value of an enum type as a typed sequence.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SharedDataModels
{
    public static class EnumUtils
    {
        public static IEnumerable<T> All<T>()
        {
            // GetValues runs eagerly, so a non-enum T throws ArgumentException as soon as All is
            // called, and only the Cast step is deferred.
            return Enum.GetValues(typeof(T)).Cast<T>();
        }
    }
}
