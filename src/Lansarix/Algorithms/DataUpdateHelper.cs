/*
 * Reconciles a target list of view items with a source list of models in place, so the target ends
 * up with one converted or updated item per model. UpdateBy matches by a comparable identity. It
 * maps each model identity to its source position, sorts the target by those positions with the
 * private QuickSort, removes the stale items that the sort's comparer records, then walks the
 * source positions to update, move or insert. UpdateList and UpdateInsertList match with a
 * pairwise predicate instead, and they differ in where new items go and whether matches are moved.
 * Caller callbacks do the conversion, the updates and the optional removal and add hooks.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Lansarix.Algorithms
{
    public static class DataUpdateHelper
    {
        public static void UpdateBy<TViewModel, TModel, TIdentity>(this IList<TViewModel> viewModelCollection,
            IList<TModel> modelCollection,
            Converter<TViewModel, TIdentity> viewModelIdentity,
            Converter<TModel, TIdentity> modelIdentity,
            Func<TModel, TViewModel> modelToViewModelCoverter,
            Action<TViewModel, TModel> viewModelUpdater,
            Func<TViewModel, bool> viewModelRemover = null)
            where TIdentity : IComparable<TIdentity>
        {
            // An empty source clears the target from the end, and viewModelRemover is not
            // consulted.
            if (modelCollection.Count == 0)
            {
                for (var i = viewModelCollection.Count - 1; i >= 0; i--)
                    viewModelCollection.RemoveAt(i);
                return;
            }

            // Maps each model identity to the model and its source index. Add throws
            // ArgumentException when two models share an identity.
            var dict = new Dictionary<TIdentity, Paramenter<TModel,int>>();

            for (var i = 0; i < modelCollection.Count; i++)
                dict.Add(modelIdentity.Invoke(modelCollection[i]), new Paramenter<TModel, int> { Item1 = modelCollection[i], Item2 = i });

            // Filled only as a side effect of the sort comparer: the identity and current position
            // of each target item whose identity is absent from the source.
            var indexer = new Dictionary<TIdentity, int>();

            // Example: source ids [A, B] give A→0 and B→1, so comparing target items B and A
            // returns 1.CompareTo(0) = 1. A missing identity makes the comparer return -2, which
            // QuickSort treats as a signal rather than an ordering.
            if (viewModelCollection.Count > 0)
                QuickSort(viewModelCollection, 0, viewModelCollection.Count - 1,
                    delegate (Tuple<TViewModel, int> c, Tuple<TViewModel, int> d)
                    {
                        var key1 = viewModelIdentity.Invoke(c.Item1);
                        var key2 = viewModelIdentity.Invoke(d.Item1);
                        if (!dict.TryGetValue(key1, out var value1))
                            indexer[key1] = c.Item2;
                        if (!dict.TryGetValue(key2, out var value2))
                            indexer[key2] = d.Item2;
                        if (value1 == null || value2 == null)
                            return -2; // skip sort due to key not found
                        return value1.Item2.CompareTo(value2.Item2);
                    });

            var offset = 0;
            // Removal walks positions in ascending order, and offset counts earlier removals.
            // Example: stale items at 2 and 5 are removed at 2, then at 5 - 1 = 4.
            indexer = indexer.OrderBy(kvp => kvp.Value).ToDictionary(kvp => kvp.Key, kvp => kvp.Value);
            foreach (var item in indexer)
            {
                var i = item.Value + offset;
                if (viewModelRemover == null)
                {
                    viewModelCollection.RemoveAt(i);
                    offset--;
                }
                else
                {
                    // When the remover declines, the item stays in place, and offset is left
                    // unchanged because no later position shifted.
                    if (!viewModelRemover.Invoke(viewModelCollection[i])) continue;
                    viewModelCollection.RemoveAt(i);
                    offset--;
                }
            }

            //update and insert if there not same model;
            for (var i = 0; i < modelCollection.Count; i++)
            {
                var model = modelCollection[i];
                // Walks source positions and compares identities at the same index. On a match the
                // view item is updated in place. Otherwise a later view item with that identity (the
                // sort leaves items unsorted around the stale ones it meets) is moved here and
                // updated, and only when there is none is a new view item inserted before it.
                // Past the end of the view list, items are appended.
                if (i < viewModelCollection.Count)
                {
                    var viewModel = viewModelCollection[i];
                    var modelId = modelIdentity(model);
                    var viewModelId = viewModelIdentity(viewModel);
                    if (modelId.CompareTo(viewModelId) == 0)
                    {
                        viewModelUpdater(viewModel, model);
                        viewModelCollection[i] = viewModel;
                    }
                    else
                    {
                        // Linear scan for a later item with the same identity, so the whole walk
                        // can cost quadratic time.
                        var j = i + 1;
                        while (j < viewModelCollection.Count && modelId.CompareTo(viewModelIdentity(viewModelCollection[j])) != 0)
                            j++;
                        if (j < viewModelCollection.Count)
                        {
                            viewModel = viewModelCollection[j];
                            // Since j > i, removing at j leaves index i unchanged for the insert
                            // that follows.
                            viewModelCollection.RemoveAt(j);
                            viewModelUpdater(viewModel, model);
                            viewModelCollection.Insert(i, viewModel);
                        }
                        else
                            viewModelCollection.Insert(i, modelToViewModelCoverter(model));
                    }
                }
                else
                    viewModelCollection.Add(modelToViewModelCoverter(model));
            }
        }

        /// <summary>
        /// Mutable pair of a model and its source index. Because it is a class, a failed
        /// TryGetValue yields null, which the comparer tests.
        /// </summary>
        class Paramenter<T1, T2> {
            public T1 Item1 { set; get; }
            public T2 Item2 { set; get; }
        }

        /// <summary>
        /// Быстрая QuickSort сортировка списка
        /// </summary>
        private static void QuickSort<TViewModel>(IList<TViewModel> elements,
            int left, int right, Comparison<Tuple<TViewModel, int>> comparer)
        {
            // Hoare-style partition around the middle element, recursing into both sides. The
            // pivot value and its index are fixed at the start even if swaps later move that
            // element. The comparer gets each element paired with its current index.
            int i = left, j = right;
            var pivot = elements[(left + right) / 2];
            var index = (left + right) / 2;

            while (i <= j)
            {
                var setSorted = false;
                while (true)
                {
                    var compDesc = comparer(Tuple.Create(elements[i], i), Tuple.Create(pivot, index));
                    // A -2 result ends this scan and sets setSorted, so the pair met here is not
                    // swapped, though i and j still advance past it.
                    if (compDesc == -2)
                    {
                        setSorted = true;
                        break;
                    }
                    if (compDesc < 0) i++;
                    else break;
                }
                while (true)
                {
                    var compDesc = comparer(Tuple.Create(elements[j], j), Tuple.Create(pivot, index));
                    if (compDesc == -2)
                    {
                        setSorted = true;
                        break;
                    }
                    if (compDesc > 0) j--;
                    else break;
                }

                // With i and j crossed, both halves are settled for this pass; otherwise the pair
                // at i and j is swapped unless a -2 was seen.
                if (i <= j)
                {
                    // Swap
                    if (!setSorted)
                    {
                        var tmp = elements[i];
                        elements[i] = elements[j];
                        elements[j] = tmp;
                    }
                    i++;
                    j--;
                }
            }

            // Recursive calls
            if (left < j)
                QuickSort(elements, left, j, comparer);

            if (i < right)
                QuickSort(elements, i, right, comparer);
        }


        /// <summary>
        /// Removes target items that match no model, calling viewModelRemover first. It then
        /// updates each remaining item from the first model it matches and appends converted items
        /// for unmatched models. Existing target order is kept, and each step costs up to target ×
        /// source predicate calls. The default predicate calls the view item's Equals with the
        /// model.
        /// </summary>
        public static void UpdateList<TViewModel, TModel>(
            this IList<TViewModel> viewModelCollection,
            IList<TModel> modelCollection,
            Func<TViewModel, TModel, bool> identifyItems,
            Func<TModel, TViewModel> modelToViewModelCoverter,
            Action<TViewModel, TModel> viewModelUpdater,
            Action<TViewModel> viewModelRemover = null,
            Action<TViewModel> beforeAddAction = null)
        {
            identifyItems = identifyItems ?? ((item1, item2) => item1.Equals(item2));

            foreach (var vm in viewModelCollection
                .Where(vm => !modelCollection.Any(m => identifyItems(vm, m)))
                .ToArray())
            {
                if (viewModelRemover != null)
                    viewModelRemover(vm);
                viewModelCollection.Remove(vm);
            }

            for (var i = 0; i < viewModelCollection.Count; i++)
            {
                var vm = viewModelCollection[i];
                var m = modelCollection
                    .FirstOrDefault(model => identifyItems(vm, model));
                if (m != null)
                    viewModelUpdater(vm, m);
            }

            // The filter is evaluated lazily against the growing target, so a model matching an
            // item added earlier in this loop is not added again.
            foreach (var m in modelCollection.Where(m => !viewModelCollection.Any(vm => identifyItems(vm, m))))
            {
                var viewModel = modelToViewModelCoverter(m);
                if (beforeAddAction != null)
                    beforeAddAction(viewModel);
                viewModelCollection.Add(viewModel);
            }
        }

        /// <summary>
        /// Same removal step as UpdateList. Then, for each source position i, it inserts a
        /// converted item at i when nothing matches, or appends it when the target is shorter.
        /// Matches are moved to i only when the target is an ObservableCollection, and then updated
        /// when viewModelUpdater is not null.
        /// </summary>
        public static void UpdateInsertList<TViewModel, TModel>(
            this IList<TViewModel> viewModelCollection,
            IList<TModel> modelCollection,
            Func<TViewModel, TModel, bool> identifyItems,
            Func<TModel, TViewModel> modelToViewModelCoverter,
            Action<TViewModel, TModel> viewModelUpdater,
            Action<TViewModel> viewModelRemover = null,
            Action<TViewModel> beforeAddAction = null)
        {
            identifyItems = identifyItems ?? ((item1, item2) => item1.Equals(item2));
            foreach (var vm in viewModelCollection
                .Where(vm => !modelCollection.Any(m => identifyItems(vm, m)))
                .ToArray())
            {
                if (viewModelRemover != null)
                    viewModelRemover(vm);
                // Breaks into an attached debugger when Remove finds no element to remove.
                if (!viewModelCollection.Remove(vm))
                    System.Diagnostics.Debugger.Break();
            }

            for (var i = 0; i < modelCollection.Count; i++)
            {
                var vm = viewModelCollection
                    .FirstOrDefault(m => identifyItems(m, modelCollection[i]));
                if (vm == null)
                {
                    var viewModel = modelToViewModelCoverter(modelCollection[i]);
                    if (beforeAddAction != null)
                        beforeAddAction(viewModel);
                    if (viewModelCollection.Count > i)
                        viewModelCollection.Insert(i, viewModel);
                    else
                        viewModelCollection.Add(viewModel);
                }
                else
                {
                    var viewCollection = viewModelCollection as System.Collections.ObjectModel.ObservableCollection<TViewModel>;
                    if (viewCollection != null)
                    {
                        var oldIndex = viewModelCollection.IndexOf(vm);
                        var newIndex = i;
                        // Move needs both indexes within the collection, so a target position past
                        // the end leaves the item where it is.
                        if (newIndex != oldIndex && newIndex < viewCollection.Count)
                            viewCollection.Move(oldIndex, newIndex);
                    }
                    if (viewModelUpdater != null)
                        viewModelUpdater(vm, modelCollection[i]);
                }
            }
        }

        /// <summary>
        /// Delegate whose first argument is passed by reference, so the callee can replace it.
        /// </summary>
        public delegate void RefAction<T1, in T2>(ref T1 arg1, T2 arg2);
    }
}
