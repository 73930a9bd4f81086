/*
 * Implements an optional value: an Option<T> either holds a non-null value, marked by IsSome, or
 * holds nothing. The static helpers create options and map, chain and flatten them. Map and Bind
 * skip the given function entirely for None.
 */
using System;
using System.Collections.Generic;

namespace GarneRo.Core
{
    public static class Option
    {
        public static Option<T> None<T>()
        {
            return new Option<T>();
        }

        public static Option<T> Some<T>(T value)
        {
            return new Option<T>(value);
        }

        public static IEnumerable<T> ToIEnumerable<T>(this Option<IEnumerable<T>> option)
        {
            if (!option.IsSome)
            {
                IEnumerable<T> result = new T[0];
                return result;
            }
            return option.Value;
        }

        /// <summary>
        /// None becomes an empty sequence and Some becomes a one-element sequence.
        /// </summary>
        public static IEnumerable<T> ToIEnumerable<T>(this Option<T> option)
        {
            if (!option.IsSome)
            {
                return new T[0];
            }

            return new[] { option.Value };
        }

        /// <summary>
        /// The mapped result is wrapped again with Some, so a mapFunc that returns null makes the
        /// Option constructor throw ArgumentException.
        /// </summary>
        public static Option<TR> Map<T, TR>(this Option<T> input, Func<T, TR> mapFunc)
        {
            if (!input.IsSome)
            {
                return None<TR>();
            }
            return Some(mapFunc(input.Value));
        }

        /// <summary>
        /// Unlike Map, func returns an Option itself, so a None it produces is passed through
        /// rather than wrapped.
        /// </summary>
        public static Option<TR> Bind<T, TR>(this Option<T> option, Func<T, Option<TR>> func)
        {
            return option.Match(() => None<TR>(), v => func(v));
        }
    }

    public class Option<T>
    {
        private readonly T _value;

        public T Value => _value;

        public bool IsSome { get; }

        /// <summary>
        /// The empty constructor builds None: IsSome stays false and Value is the default of T.
        /// </summary>
        public Option()
        {
            _value = default(T);
        }

        public Option(T value)
        {
            // Null is refused, so IsSome true always means a real value is present.
            if (value == null)
            {
                throw new ArgumentException("value");
            }
            _value = value;
            IsSome = true;
        }

        public TR Match<TR>(Func<TR> none, Func<T, TR> some)
        {
            if (!IsSome)
            {
                return none();
            }
            return some(Value);
        }
    }
}
