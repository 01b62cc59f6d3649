/*
 * Exposes the backing array of a List of structs as a Span or Memory without copying, and appends
 * span contents to a list. A private nested class finds the list's one non-public array field by
 * reflection and compiles an expression that reads it; one instance is built per element type and
 * then reused for every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace WelsaLio.Extensions;

public static class ListExtensions
{
    private sealed class ItemsAccessor<TItem>
        where TItem : struct
    {
        private readonly Func<List<TItem>, TItem[]> _itemsGetter;

        private ItemsAccessor()
        {
            var type = typeof(List<TItem>);
            // Single requires exactly one array-typed instance field; otherwise it throws while
            // this type is statically initialized.
            var fieldInfo =
                type.GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                    .Single(static field => field.FieldType.IsArray);
            var d = Expression.Parameter(type);
            var d2 = Expression.Field(d, fieldInfo);
            _itemsGetter = Expression
                           .Lambda<Func<List<TItem>, TItem[]>>(d2, d)
                           .Compile();
        }

        private static readonly ItemsAccessor<TItem>
            _instance = new();

        public Func<List<TItem>, TItem[]> GetItemsGetter()
            => _itemsGetter;

        public static ItemsAccessor<TItem> Instance()
            => _instance;
    }

    public static Span<T> AsSpan<T>(this List<T> list)
        where T : struct
    {
        if (list == null)
        {
            throw new ArgumentNullException("list");
        }

        var size = list.Count;
        if (size <= 0)
        {
            return Span<T>.Empty;
        }

        // The span shares storage with the list, so writes through it change the list, and it
        // covers only the first Count items, not spare capacity.
        return ItemsAccessor<T>.Instance().GetItemsGetter()(list)
                               .AsSpan(0, size);
    }

    public static Memory<T> AsMemory<T>(this List<T> list)
        where T : struct
    {
        if (list == null)
        {
            throw new ArgumentNullException("list");
        }

        var size = list.Count;
        if (size <= 0)
        {
            return Memory<T>.Empty;
        }

        // Same slicing as AsSpan, but as Memory, which can be stored and used outside the current
        // stack frame.
        return ItemsAccessor<T>.Instance().GetItemsGetter()(list)
                               .AsMemory(0, size);
    }

    public static void AddRange<T>(this List<T> list, ReadOnlySpan<T> data)
    {
        if (list == null)
        {
            throw new ArgumentNullException("list");
        }

        // Items are added one at a time; an empty span leaves the list unchanged.
        for (var x = 0; x < data.Length; x++)
        {
            list.Add(data[x]);
        }
    }
}
