/*
 * Times named code regions per thread with Stopwatch timestamps and adds up the results across
 * threads by name. Start clears the shared counters and sets the enabled flag. Each Measure call
 * then pushes a frame onto the calling thread's stack and returns a scope whose Dispose records
 * inclusive and exclusive ticks and charges its inclusive time to the frame beneath it. Stop
 * clears the flag and turns the counters into entries sorted by inclusive milliseconds,
 * descending. Exclusive time is inclusive time minus the time of nested scopes that closed in
 * stack order.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;

namespace CalmeFen.Libs
{
    /// <summary>
    /// 全局细粒度性能计数器，线程级调用栈微秒精度。
    /// 所有线程的函数均被纳入统计，如函数未执行则不产生数据。
    /// </summary>
    public static class FineProfiler
    {
        // 全局计数器：函数名 → 计数容器，线程安全
        private static readonly ConcurrentDictionary<string, Counter> Counters = new ConcurrentDictionary<string, Counter>(StringComparer.Ordinal);

        // 每个线程独立的调用栈
        [ThreadStatic]
        private static Stack<Frame> frames;

        private static int enabled;

        /// <summary>开始计时：清空计数器。</summary>
        public static void Start()
        {
            Counters.Clear();
            // Because frames is thread-static, this resets only the calling thread's stack, and
            // other threads keep theirs.
            frames = null;
            Volatile.Write(ref enabled, 1);
        }

        /// <summary>停止计时并返回排序后的统计结果（按inclusive降序）。</summary>
        public static IReadOnlyList<FineProfilerEntry> Stop()
        {
            Volatile.Write(ref enabled, 0);
            // Stop does not clear Counters; only Start does.
            return Counters
                .Select(pair => pair.Value.ToEntry(pair.Key))
                .OrderByDescending(entry => entry.InclusiveMilliseconds)
                .ToList();
        }

        /// <summary>标记一个函数的执行范围。using 块结束时自动记录。</summary>
        public static IDisposable Measure(string name)
        {
            // While profiling is disabled, callers get the shared no-op scope, so no frame or
            // counter is touched.
            if (Volatile.Read(ref enabled) == 0)
                return InactiveScope.Instance;

            if (frames == null)
                frames = new Stack<Frame>();

            // The frame is pushed before the scope is returned, so a nested Measure on the same
            // thread finds it on top and treats it as the parent.
            var frame = new Frame(name, Stopwatch.GetTimestamp());
            frames.Push(frame);
            return new ActiveScope(frame);
        }

        private sealed class ActiveScope : IDisposable
        {
            // 本作用域独占的帧引用
            private Frame frame;

            public ActiveScope(Frame frameToClose)
            {
                this.frame = frameToClose;
            }

            public void Dispose()
            {
                // Swapping the field to null makes a second Dispose of the same scope return
                // without recording again.
                var current = Interlocked.Exchange(ref frame, null);
                if (current == null)
                    return;

                var endedAt = Stopwatch.GetTimestamp();
                var inclusive = endedAt - current.StartedAt;
                // For example, a scope lasting 10 ms whose children closed after 4 ms in total
                // yields 10 ms inclusive and 6 ms exclusive.
                var exclusive = inclusive - current.ChildTicks;

                Counters.GetOrAdd(current.Name, _ => new Counter()).Add(inclusive, exclusive);

                // 弹出自身，并将 inclusive 累加到父帧
                if (FineProfiler.frames != null && FineProfiler.frames.Count > 0)
                {
                    var popped = FineProfiler.frames.Pop();
                    if (!ReferenceEquals(popped, current))
                    {
                        // 栈引用错乱，清空避免脏状态
                        FineProfiler.frames.Clear();
                    }
                    else if (FineProfiler.frames.Count > 0)
                    {
                        var parent = FineProfiler.frames.Peek();
                        // Adding the child's inclusive time rather than its exclusive time also
                        // keeps all grandchild time out of the parent's exclusive figure.
                        parent.ChildTicks += inclusive;
                    }
                }
            }
        }

        private sealed class InactiveScope : IDisposable
        {
            public static readonly InactiveScope Instance = new InactiveScope();

            public void Dispose()
            {
            }
        }

        private sealed class Frame
        {
            public Frame(string name, long startedAt)
            {
                Name = name;
                StartedAt = startedAt;
            }

            public string Name { get; }

            public long StartedAt { get; }

            /// <summary>
            /// Sum of the inclusive ticks of nested scopes that were popped while this frame sat
            /// directly beneath them.
            /// </summary>
            public long ChildTicks { get; set; }
        }

        private sealed class Counter
        {
            private long count;
            private long inclusiveTicks;
            private long exclusiveTicks;

            /// <summary>
            /// Each field is updated atomically on its own, so threads that share a name can add to
            /// the same counter concurrently.
            /// </summary>
            public void Add(long inclusive, long exclusive)
            {
                Interlocked.Increment(ref count);
                Interlocked.Add(ref inclusiveTicks, inclusive);
                Interlocked.Add(ref exclusiveTicks, exclusive);
            }

            public FineProfilerEntry ToEntry(string name)
            {
                return new FineProfilerEntry
                {
                    Name = name,
                    Count = Interlocked.Read(ref count),
                    InclusiveMilliseconds = TicksToMilliseconds(Interlocked.Read(ref inclusiveTicks)),
                    ExclusiveMilliseconds = TicksToMilliseconds(Interlocked.Read(ref exclusiveTicks))
                };
            }
        }

        private static double TicksToMilliseconds(long ticks)
        {
            // Ticks are Stopwatch timestamp units; with a frequency of 10,000,000 per second,
            // 25,000 ticks gives 2.5 ms.
            return ticks * 1000.0 / Stopwatch.Frequency;
        }
    }

    /// <summary>单个函数的统计结果。</summary>
    public sealed class FineProfilerEntry
    {
        public string Name { get; set; }
        public long Count { get; set; }

        /// <summary>包含子函数的总时间（毫秒）。</summary>
        public double InclusiveMilliseconds { get; set; }

        /// <summary>不含子函数的净时间（毫秒）。</summary>
        public double ExclusiveMilliseconds { get; set; }
    }
}
