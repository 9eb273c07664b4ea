/*
 * Tests the Lansarix list-sync extensions, which reconcile a list of View items against a list of
 * Model items matched by Id, and the GetMemberInfo expression helper. Models carry names "new"+id
 * and views carry "old"+id, so a "new" name in a view shows that the update callback ran on it.
 * Assert.Same checks show that surviving views are the same objects, moved rather than recreated.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Expressions;
using Lansarix;
using Lansarix.Algorithms;
using Xunit;

namespace Lansarix.Tests
{
    public class DataUpdateHelperTests
    {
        class Model
        {
            public int Id;
            public string Name;
            public int Age { get; set; }
        }

        class View
        {
            public int Id;
            public string Name;
        }

        static List<Model> Models(params int[] ids) => ids.Select(i => new Model { Id = i, Name = "new" + i }).ToList();

        static List<View> Views(params int[] ids) => ids.Select(i => new View { Id = i, Name = "old" + i }).ToList();

        static View ToView(Model m) => new View { Id = m.Id, Name = m.Name };

        static void Update(View v, Model m) => v.Name = m.Name;

        static bool Same(View v, Model m) => v.Id == m.Id;

        /// <summary>
        /// The remover is passed to UpdateBy, and the tests show that when it returns false the
        /// stale view is kept.
        /// </summary>
        static void UpdateBy(IList<View> views, IList<Model> models, Func<View, bool> remover = null)
        {
            views.UpdateBy(models, v => v.Id, m => m.Id, ToView, Update, remover);
        }

        [Fact]
        public void UpdateBy_SortsUpdatesInPlaceRemovesStaleAndAddsNew()
        {
            var views = Views(1, 2, 3, 4);
            var kept = views.Where(v => v.Id == 1 || v.Id == 3).ToList();

            // Views 2 and 4 have no model and are dropped, 3 and 1 are updated and reordered to
            // match the models, and 5 is created through ToView.
            UpdateBy(views, Models(3, 1, 5));

            Assert.Equal(new[] { 3, 1, 5 }, views.Select(v => v.Id));
            Assert.Equal(new[] { "new3", "new1", "new5" }, views.Select(v => v.Name));
            Assert.Same(kept[1], views[0]);
            Assert.Same(kept[0], views[1]);
        }

        [Fact]
        public void UpdateBy_KeepsStaleItemsTheRemoverRefuses()
        {
            var views = Views(7, 1, 8, 2);
            var asked = new List<int>();

            // Only the stale views 7 and 8 go to the remover. Returning false keeps 8, and the
            // matched views still end in model order 1, 2.
            UpdateBy(views, Models(1, 2), v => { asked.Add(v.Id); return v.Id != 8; });

            Assert.Equal(new[] { 7, 8 }, asked.OrderBy(i => i));
            Assert.Contains(views, v => v.Id == 8);
            Assert.DoesNotContain(views, v => v.Id == 7);
            Assert.Equal(new[] { 1, 2 }, views.Where(v => v.Id != 8).Select(v => v.Id));
        }

        [Fact]
        public void UpdateBy_AnEmptyModelListClearsWithoutAskingTheRemover()
        {
            var views = Views(1, 2);

            // The remover throws if it is called, so this proves an empty model list clears the
            // views without asking the remover.
            UpdateBy(views, Models(), v => throw new InvalidOperationException());

            Assert.Empty(views);
        }

        [Fact]
        public void UpdateList_RemovesStaleUpdatesAndAppendsNewAtTheEnd()
        {
            var views = Views(3, 1, 2);
            var removed = new List<int>();
            var added = new List<int>();

            // UpdateList keeps the surviving views in their current order (3 before 1) and appends
            // new ones at the end. Each removal and addition also runs its callback once.
            views.UpdateList(Models(1, 4, 3), Same, ToView, Update, v => removed.Add(v.Id), v => added.Add(v.Id));

            Assert.Equal(new[] { 3, 1, 4 }, views.Select(v => v.Id));
            Assert.Equal(new[] { "new3", "new1", "new4" }, views.Select(v => v.Name));
            Assert.Equal(new[] { 2 }, removed);
            Assert.Equal(new[] { 4 }, added);
        }

        [Fact]
        public void UpdateInsertList_PutsAnObservableCollectionInModelOrder()
        {
            var views = new ObservableCollection<View>(Views(3, 9, 1, 2));
            var removed = new List<int>();

            // On an ObservableCollection the views are reordered to model order 1, 4, 2, 3, and 9
            // is removed.
            views.UpdateInsertList(Models(1, 4, 2, 3), Same, ToView, Update, v => removed.Add(v.Id));

            Assert.Equal(new[] { 1, 4, 2, 3 }, views.Select(v => v.Id));
            Assert.Equal(new[] { "new1", "new4", "new2", "new3" }, views.Select(v => v.Name));
            Assert.Equal(new[] { 9 }, removed);
        }

        [Fact]
        public void UpdateInsertList_OnlyInsertsIntoAPlainList()
        {
            var views = Views(3, 1);

            // On a plain List the existing views keep their places and new ones are inserted at
            // their model index: 4 goes in at 1, giving 3, 4, 1, then 5 at 3.
            views.UpdateInsertList(Models(1, 4, 3, 5), Same, ToView, Update);

            Assert.Equal(new[] { 3, 4, 1, 5 }, views.Select(v => v.Id));
            Assert.Equal(new[] { "new3", "new4", "new1", "new5" }, views.Select(v => v.Name));
        }

        [Fact]
        public void GetMemberInfo_ReadsPlainAndConvertedMemberAccess()
        {
            Expression<Func<Model, string>> name = m => m.Name;
            // Boxing the int to object wraps the member access in a Convert node, which
            // GetMemberInfo has to unwrap.
            Expression<Func<Model, object>> age = m => m.Age;

            Assert.Equal("Name", name.GetMemberInfo().Name);
            Assert.Equal("Age", age.GetMemberInfo().Name);
        }
    }
}
