/*
 * Read-only projected view of another list: each indexed read applies the selector to the input
 * element at that position, and no result is cached. The input is either held directly or fetched
 * again from a delegate on every access to Input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.DataStructures
{
    public class TranslatedList<Tin, Tout> : IReadOnlyList<Tout>
    {
        readonly Func<IReadOnlyList<Tin>> _getInput;
        readonly IReadOnlyList<Tin> _input;
        readonly Func<Tin, Tout> _selector;
        /// <summary>
        /// The constructors set exactly one of _input and _getInput; with the delegate form, each
        /// access sees whatever list the delegate returns at that moment.
        /// </summary>
        public IReadOnlyList<Tin> Input => _input ?? _getInput();
        public Tout this[int index] => _selector(Input[index]);
        public int Count => Input.Count;

        public TranslatedList(IEnumerable<Tin> input, Func<Tin, Tout> selector)
        {
            // A sequence that is not already an IReadOnlyList is copied once here, so later
            // changes to the source do not show.
            if (input is IReadOnlyList<Tin> inputRol)
                _input = inputRol;
            else
                _input = input.ToList().AsReadOnly();
            _selector = selector;
        }

        public TranslatedList(IList<Tin> input, Func<Tin, Tout> selector)
        {
            _input = IListExtensions.AsReadOnly(input);
            _selector = selector;
        }

        public TranslatedList(Func<IReadOnlyList<Tin>> getInput, Func<Tin, Tout> selector)
        {
            _getInput = getInput;
            _selector = selector;
        }

        public IEnumerator<Tout> GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        private IEnumerator<Tout> GetEnumeratorInternal() 
        {
            // Count is re-read on each step, and with the delegate form both Count and the indexer
            // fetch the input again, giving two fetches per element.
            for (int i = 0; i < Count; i++)
            {
                yield return this[i];
            }
        }
    }
}
