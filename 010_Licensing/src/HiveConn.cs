/*
 * Reads query results page by page, following the continuation token each response carries under
 * rows@next. PageFetcher overlaps requests: a background worker takes queued tokens and starts
 * each page in the next slot of a fixed ring, while the reader consumes slots in the same ring
 * order; a semaphore caps how many started pages may sit unread. Tokens reach the queue from
 * response callbacks, PushPageToken and a state store's token list. SequentialPageReader instead
 * sends one request per read on the caller's thread. QueryChain runs several queries one after
 * another through such cursors, ParallelismPolicy decides from connection properties and statement
 * type whether overlapping is used, and two SqlModifier subclasses rewrite literal values and
 * locally computable expressions in a parsed statement.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using EvdeFen.Sql;

namespace Licensing
{
    /// <summary>
    /// Pages move through slots in a fixed cycle driven by two counters. dispatchIndex is advanced
    /// by StartPage and readIndex by TryNextQuery, and both start at 0 and are taken modulo the
    /// slot count. So the k-th dispatched token uses slot k mod the slot count, which is the slot
    /// the k-th TryNextQuery reads. Slot 0 holds the first page, which ReadNextPage starts itself.
    /// </summary>
    internal sealed class PageFetcher : Pager
    {
        /// <summary>
        /// Slot count and semaphore capacity, read from the MaxThreads connection property with 5
        /// as the default.
        /// </summary>
        protected internal int ThreadLimit;
        /// <summary>
        /// Tokens that DequeueToken has taken off the bbl queue but whose page has not been read
        /// yet; ReadNextPage removes a token once its slot is read. TryNextQuery treats a non-empty
        /// list as more pages to come. It is guarded by SyncRoot.
        /// </summary>
        protected internal System.Collections.Generic.LinkedList<string> ActiveTokens;
        /// <summary>
        /// Ring of per-page slots; its length equals ThreadLimit and is set only in the
        /// constructor.
        /// </summary>
        private PageFetcher.PageSlot[] slots;
        /// <summary>
        /// Set by Shutdown or after a worker failure. It ends WorkerLoop, stops TryNextQuery from
        /// waiting, and makes PushPageToken and HandleRowsNext drop tokens.
        /// </summary>
        private bool stopped;
        /// <summary>
        /// Counts TryNextQuery advances; modulo slots.Length it picks the slot that ReadNextPage
        /// and CurrentToken use.
        /// </summary>
        private int readIndex;
        /// <summary>
        /// Incremented before each dispatch in StartPage, so the first dispatched token follows
        /// slot 0, which holds the first page.
        /// </summary>
        private int dispatchIndex;
        /// <summary>
        /// Limit on how long ReadNextPage waits for an already read slot to be refilled: the
        /// connection timeout when positive, otherwise 30.
        /// </summary>
        private int timeoutSeconds;

        // Read operations to the _stop field will frequently happen on multiple threads, there is no
        // need to synchronize however, since a race condition is not possible and since the other 
        // thread will stop executing shortly after.  The only race condition is when stop() is called 
        // and then immediately after the execution is aborted and a new request is made to stopExecution
        // but the next token has already been processed before receiving the call.  This race condition
        // is unavoidable.
        protected internal object SyncRoot = new object();
        /// <summary>
        /// Lets Shutdown run its body only once; it is set in finally, so a shutdown that throws is
        /// not attempted again.
        /// </summary>
        private bool closed = false;
        /// <summary>
        /// One permit per page that has been started but not yet read. A permit is taken in
        /// StartPage or in ReadNextPage's first request, and given back in ReadNextPage's finally.
        /// With MaxThreads 5, a sixth page cannot start until one of the five unread pages is read.
        /// </summary>
        private System.Threading.Semaphore slotSemaphore = null;
        /// <summary>
        /// Last token queued by PushPageToken or HandleRowsNext; an immediate repeat of the same
        /// token is dropped.
        /// </summary>
        private string lastToken = null;
        /// <summary>
        /// Background thread running WorkerLoop, started in the constructor.
        /// </summary>
        private System.Threading.Thread workerThread = null;

        /// <summary>
        /// Sizes the slot ring and the semaphore from MaxThreads, picks the timeout, and starts the
        /// worker before any page is read. The worker then idles until a token is queued.
        /// </summary>
        public PageFetcher(QueryDataAccessBase d, HiveConnection f, IVariableScope m, OrderedMap p, EvdeFen.Sql.SQLQuery q, object x, int aa)
            : base(d, f, m, p, q, x, aa)
        {
            readIndex = 0;
            dispatchIndex = 0;
            ThreadLimit = f.GetIntegerProperty("MaxThreads", 5);
            slots = new PageFetcher.PageSlot[ThreadLimit];
            int ab = bbi.GetTimeout();
            // For example, a timeout of 0 or -1 from GetTimeout gives 30.
            this.timeoutSeconds = ab > 0 ? ab : 30;

            ActiveTokens = new System.Collections.Generic.LinkedList<string>();
            slotSemaphore = new System.Threading.Semaphore(ThreadLimit, ThreadLimit);

            // Every slot starts in State 0 and records its ring position in Index.
            for (int ae = 0; ae < ThreadLimit; ae++)
            {
                slots[ae] = new PageFetcher.PageSlot(this);
                slots[ae].Index = ae;
            }

            if (workerThread == null)
            {
                workerThread = new System.Threading.Thread(this.WorkerLoop);
                // A background thread does not keep the process alive if Shutdown is never called.
                workerThread.IsBackground = true;
                workerThread.Start();
            }
        }

        /// <summary>
        /// Returns the page held by the slot at readIndex. A slot in State 0 never had a request,
        /// so it takes a permit and starts one with the unmodified bbj parameters. A slot in State
        /// 1 was started by StartPage and is read directly. A slot in State 2 was already read: the
        /// method waits for it to be refilled and returns null if the deadline passes.
        /// </summary>
        protected internal override ColumnList<IPropertyBag> ReadNextPage()
        {
            // Maps the running page count onto the ring: with MaxThreads 5, readIndex 6 uses slot
            // 1.
            int ae = readIndex % slots.Length;
            PageFetcher.PageSlot m = slots[ae];
            // Holding the slot's lock keeps StartPage from refilling the slot while its rows are
            // taken.
            lock (m)
            {
                // No rows@next is added here, so this request fetches the query's first page.
                if (m.State == 0)
                {
                    // Taken here because the finally below releases one permit for every page
                    // read.
                    slotSemaphore.WaitOne();
                    m.NextPageToken = null;
                    m.StartTime = ArrayCopier.e();
                    // The slot is passed as the IResponseSink, which is how its rows@next reaches
                    // HandleRowsNext.
                    IFieldList p = this.t.r(base.h, base.r, base.F, bbj, (IResponseSink)m);
                    m.Reader = new QueryRunner(bbi, p);
                    m.Reader.h();
                    m.Cursor = p;
                    m.State = 1;
                }
                else if (m.State == 2)
                {
                    // Deadline: a timeoutSeconds of 30 adds 30000 to the current ArrayCopier.e()
                    // value. The loop rechecks State after each jwQ.r call on the slot with 20.
                    long q = (this.timeoutSeconds * 1000) + ArrayCopier.e();
                    while (m.State == 2 && ArrayCopier.e() < q)
                    {
                        jwQ.r(m, 20);
                    }
                    // Still State 2 at the deadline: null is returned before the try block, so no
                    // permit is released and no token is removed.
                    if (m.State == 2)
                    {
                        return null;
                    }
                }

                ColumnList<IPropertyBag> d;
                try
                {
                    m.Rows = a(m.Reader);
                    d = m.Rows;
                    // Tokens the state store gathered during this read are handed to the worker.
                    LoadStateTokens();
                }
                catch (MissingKeyException x)
                {
                    m.State = 2;
                    throw x;
                }
                finally
                {
                    // Runs on success and on failure. The token leaves ActiveTokens, the slot
                    // becomes State 2 so StartPage may reuse it, and the permit taken when the
                    // page started is returned.
                    if (!ExpressionUtil.qV(m.Token))
                        RemoveActiveToken(m.Token);

                    m.State = 2;
                    slotSemaphore.Release(1);
                }

                // Logging reads m.Rows and NextPageToken, so it must come before Rows is cleared.
                CompletePage(m);
                // Clearing Rows means the slot no longer holds the page while it waits to be
                // reused.
                m.Rows = null;
                return d;
            }
        }

        /// <summary>
        /// Reports the token that the current slot's response carried, as stored by HandleRowsNext;
        /// it is null when that response carried none.
        /// </summary>
        public override string CurrentToken()
        {
            int ae = readIndex;
            int d = ae % slots.Length;
            PageFetcher.PageSlot m = slots[d];
            return m.NextPageToken;
        }

        //
        // Attempt to restart the statement on the next request (likely with a new next token).
        //
        public override bool TryNextQuery()
        {
            // Moves to the next page in ring order and waits until StartPage has started a request
            // in that slot. When nothing is queued and nothing is active, it returns false without
            // advancing, which ends paging.
            lock (SyncRoot)
            {
                if (bbl.Count == 0 && ActiveTokens.Count == 0)
                {
                    // Nothing has happened yet
                    return false;
                }
            }

            // The index moves before the wait, so CurrentToken and ReadNextPage already point at
            // the new slot.
            System.Threading.Interlocked.Increment(ref readIndex);
            int ae = readIndex;
            int d = ae % slots.Length;
            PageFetcher.PageSlot m = slots[d];
            // The loop keeps waiting until StartPage puts this slot into state 1, or until the
            // worker has stopped.
            while (m.State != 1)
            {
                // Without this check, the loop would keep waiting after the worker has stopped,
                // because no slot would ever reach State 1 again.
                if (stopped)
                {
                    return false;
                }
                lock (m)
                {
                    jwQ.r(m, 20);
                }
            }
            // base.g is cleared, as SequentialPageReader.TryNextQuery does before it returns true.
            base.g = null;
            return true;
        }

        //
        // Stop any queries on this connection
        //
        public override void Shutdown()
        {
            // Sets stopped first, so the worker and any waiting TryNextQuery leave their loops.
            // Then, under SyncRoot, it calls Cursor.yt() on each started but unread slot, ignoring
            // failures so one slot cannot block the rest. After that it sends the result set close
            // request and calls the base Shutdown.
            if (this.closed)
            {
                return;
            }

            stopped = true;
            lock (SyncRoot)
            {
                try
                {
                    for (int aa = 0; aa < slots.Length; aa++)
                    {
                        // Only State 1 slots were started and not yet read; a State 0 slot still
                        // has a null Cursor.
                        if (slots[aa].State == 1)
                        {
                            try
                            {
                                slots[aa].Cursor.yt();
                            }
                            catch (System.Exception)
                            {
                            }
                        }
                    }
                    HttpV2QueryExecutor.d(this.bbi, base.F.GetQueryId());
                    CloseResultSets();
                    base.Shutdown();
                }
                finally
                {
                    this.closed = true;
                }
            }
        }

        //
        // Subclasses should call this function when setToken is called
        // Adds the token to the TokenList
        //
        public override void PushPageToken(string aa)
        {
            // Drops a token after shutdown, an empty one as judged by ExpressionUtil.qV, and a
            // repeat of the last queued token. For example, pushing A, A, B queues A and B, while
            // A, B, A queues all three.
            if (stopped) return;
            if (ExpressionUtil.qV(aa)) return;
            if (!ExpressionUtil.qV(lastToken) && lastToken.Equals(aa))
            {
                return;
            }
            EnqueueToken(aa);
            lastToken = aa;
        }

        //
        // Call to release resources associated with this token at the stored procedure
        // once all results have been received from the server.
        //
        private void CloseResultSets()
        {
            // Collects the tokens of slots in State 1, which were dispatched but not read. They
            // are sent as pagetoken, together with the iterator id if there is one, in a
            // sys_resultset_close.rsd request. Each key is added only when it has a value.
            ColumnList<string> aa = null;
            for (int i = 0; i < slots.Length; i++)
            {
                PageFetcher.PageSlot q = slots[i];
                if (q.State == 1)
                {
                    if (aa == null)
                    {
                        aa = new ColumnList<string>();
                    }
                    aa.Add(slots[i].Token);
                }
            }
            OrderedMap m = new OrderedMap();

            if (aa != null)
            {
                m.q("pagetoken", aa);
            }

            string p = HttpV2QueryExecutor.s(this.bbi);
            if (p != null)
            {
                m.q("iteratorid", p);
            }

            QueryRequest x = QueryRequest.b("sys_resultset_close.rsd", m);
            QueryPipeline ab = this.t.n();
            RemoteProcedure ae = ab.b(x.n());

            // The request is executed only when the pipeline returns a procedure for it.
            if (ae != null)
            {
                IVariableScope d = ab.i(x, null);
                ab.C(d, ae);
            }
        }

        //
        // Call to enqueue a token such that NextTokenBoostWorker can make requests
        //
        protected internal void EnqueueToken(string aa)
        {
            // Queues the token under SyncRoot and then calls jwQ.V on SyncRoot, the same object
            // WorkerLoop passes to jwQ.r while the queue is empty.
            lock (SyncRoot)
            {
                bbl.Enqueue(aa);
                jwQ.V(SyncRoot);
            }
        }

        //
        // Subclasses should call this function to enqueue a list of tokens at once
        //
        protected internal void EnqueueTokens(string[] aa)
        {
            // Works like EnqueueToken for a batch, with one jwQ.V call after all tokens are
            // queued. Empty tokens and duplicates are not filtered here.
            lock (SyncRoot)
            {
                foreach (string q in aa)
                {
                    bbl.Enqueue(q);
                }
                jwQ.V(SyncRoot);
            }
        }

        //
        // Enqueues the tokens held in the state store.
        //
        protected internal void LoadStateTokens()
        {
            // Queues every token held by the statestore's tokenlist. TakeTokens clears that list,
            // so a token is handed over once. Nothing happens when there is no statestore or no
            // tokenlist.
            if (base.h.Of("statestore") != null)
            {
                CleanupTask d = (CleanupTask)base.h.Of("statestore");
                TokenList p = (TokenList)d.tN("tokenlist");
                if (p != null)
                {
                    string[] m = p.TakeTokens();
                    EnqueueTokens(m);
                }
            }
        }

        //
        // Called after the adapter has done reading from the server each iteration.
        // Sets the continuation token, which will be checked before starting the
        // next thread at the top of this class.
        //
        protected internal void HandleRowsNext(PageFetcher.PageSlot aa, CallParams d)
        {
            // Runs from PageSlot.OnRowsChanged while a response is processed, so the next page can
            // be dispatched before the current one is read. The token is ignored when it is empty,
            // after shutdown, or when it equals lastToken or the slot's own NextPageToken.
            if ((Licensing.tB.F(c) || Licensing.tB.T(c)))
            {
                return;
            } // _mode=SchemaOnly or _mode=SchemaNullRowAppended, do not set rows@next field

            string q = d.yw("rows@next", false);
            if (!ExpressionUtil.qV(q) && !stopped)
            {
                if (!ExpressionUtil.qV(lastToken) && lastToken.Equals(q))
                {
                    return;
                }

                if (aa.NextPageToken != null && aa.NextPageToken.Equals(q))
                {
                    return;
                }

                // Stored on the slot so CurrentToken and the page log can report it.
                aa.NextPageToken = q;
                lastToken = q;

                EnqueueToken(q);
            }
        }

        // Queue Ops...
        private void RemoveActiveToken(string aa)
        {
            // LinkedList.Remove drops only the first match, so a token listed twice stays in the
            // list once.
            lock (SyncRoot)
            {
                ActiveTokens.Remove(aa);
            }
        }
        private string DequeueToken()
        {
            // Moves a token from the queue into ActiveTokens in one locked step, so TryNextQuery
            // never finds it in neither place. It returns null when the queue is empty.
            string q = null;
            lock (SyncRoot)
            {
                if (bbl.Count > 0)
                {
                    q = this.bbl.Dequeue();
                    ActiveTokens.AddFirst(q);
                }
            }
            return q;
        }

        /// <summary>
        /// Starts the request for one token in the next ring slot. It first waits for a free
        /// permit, then waits until that slot's previous page has been read. The request is sent
        /// with the base parameters plus rows@next set to the token.
        /// </summary>
        private void StartPage(string aa)
        {
            // try lock on the _state object of one of the numThreads element of the array querystate
            if (ExpressionUtil.qV(aa))
                return;
            try
            {
                // Locking slots serialises dispatches, so taking the index and claiming the slot
                // happen together for each token.
                lock (slots)
                {
                    int q = System.Threading.Interlocked.Increment(ref dispatchIndex);
                    PageFetcher.PageSlot ah = slots[q % slots.Length];
                    // Blocks while ThreadLimit pages are started and unread.
                    slotSemaphore.WaitOne();
                    // The slot may still hold an unread page from one full cycle earlier (State
                    // 1); it is reused only after ReadNextPage marks it 2.
                    while (ah.State == 1)
                    {
                        lock (ah)
                        {
                            jwQ.r(ah, 20);
                        }
                    }
                    lock (ah)
                    {
                        N = ArrayCopier.e();
                        OrderedMap ap = Pager.e(this.bbj);
                        ap.q("rows@next", aa);
                        ah.NextPageToken = null;
                        ah.Token = aa;
                        ah.StartTime = ArrayCopier.e();
                        IFieldList af = this.t.r(base.h, base.r, base.F, ap, (IResponseSink)ah);
                        ah.Reader = new QueryRunner(this.bbi, af);
                        ah.Reader.h();
                        ah.Cursor = af;
                        ah.State = 1;
                    }
                }
            }
            catch (System.Exception ex)
            {
                // The failure is logged and then rethrown as LogException; in WorkerLoop this sets
                // stopped.
                LogError(ex);
                throw new LogException("", ExceptionText.e(ex), ex);
            }
        }

        private void LogError(System.Exception aa)
        {
            // Logs with level argument 0, while LogPage and LogQuery use 2.
            bbi.LogMessage("Error: " + ExpressionUtil.ln(aa), 0);
        }

        //
        // Called whenever a new page is created.  Pages are notified in-order so it's
        // safe to opt out of work by the state of this object (dependent on the previous page).
        //
        private void CompletePage(PageFetcher.PageSlot aa)
        {
            // Keeps the running row total v. The last page, one with no NextPageToken while H > 0,
            // logs the page and the query total without adding to v, because LogQuery adds the
            // page's own count. Pages of 100, 100 and 40 give v = 200 and a logged total of 240.
            if (ExpressionUtil.qV(aa.NextPageToken) && H > 0)
            {
                LogPage(this.bbi, aa);
                LogQuery(this.bbi, base.F.GetQuery(), 0, aa, v);
            }
            else
            {
                v += aa.Rows.K();
                LogPage(this.bbi, aa);
            }
        }

        //
        // Creates a log entry for page completion
        //
        private static void LogPage(HiveConnection d, PageFetcher.PageSlot f)
        {
            CharBuffer m = new CharBuffer();
            // Duration is EndTime minus StartTime; EndTime is set when the slot receives state 3.
            m.cw("Page successful: {0} results ({1} ms).".J(f.Rows.K(), f.EndTime - f.StartTime));
            // The next token is appended only when the response carried one.
            if (f.NextPageToken != null)
            {
                m.cw(" ").cw("NextPage: [{0}].".J(f.NextPageToken));
            }
            d.LogMessage(m.ToString(), 2);
        }

        //
        // Creates a log entry for query completion
        //
        private static void LogQuery(HiveConnection d, EvdeFen.Sql.SqlParser f, int m, PageFetcher.PageSlot p, int q)
        {
            // CompletePage passes 0 for m. The row total is q plus this page's count, and it is
            // reported only when the parsed query has a SELECT part; otherwise only the duration
            // is logged.
            CharBuffer aa = new CharBuffer();
            aa.cw("Executed query: [{0}].".J(f.GetOriginal()));
            if (Licensing.tB.F(m))
            {
                aa.cw(" ").cw("Mode: [Schema Only].".J());
            }
            if (f.GetSelect() != null)
            {
                aa.cw(" ").cw("Success: {0} results ({1} ms).".J(q + p.Rows.K(), p.EndTime - p.StartTime));
            }
            else
            {
                aa.cw(" ").cw("Success: ({0} ms).".J(p.EndTime - p.StartTime));
            }
            d.LogMessage(aa.ToString(), 2);
        }
        //
        // Next Token Boost Worker
        //
        private void WorkerLoop()
        {
            // Waits on SyncRoot in jwQ.r calls of 200 until a token is queued or stopped is set.
            // It then dispatches one token outside that lock, so producers can keep queueing while
            // StartPage blocks on the semaphore or a busy slot.
            while (true)
            {
                try
                {
                    lock (SyncRoot)
                    {
                        while (!stopped && bbl.Count == 0)
                        {
                            jwQ.r(SyncRoot, 200);
                        }
                        if (stopped)
                        {
                            return;
                        }
                    }
                    StartPage(DequeueToken());
                }
                catch (System.Exception aa)
                {
                    // Any failure ends the worker on the next pass. Pages not yet started are then
                    // never dispatched, and readers waiting in TryNextQuery stop waiting.
                    stopped = true;
                    LogError(aa);
                }
            }
        }

        //
        // Represents the state of the query execution, including the underlying
        // call and the pages that will be processed once prepared.
        //
        internal sealed class PageSlot : IResponseSink, oo
        {
            /// <summary>
            /// The owning fetcher, which receives this slot's rows@next through HandleRowsNext.
            /// </summary>
            private PageFetcher owner;
            /// <summary>
            /// 0 means never started, 1 means a request was started and not yet read, and 2 means
            /// read (or failed) and free for StartPage to reuse.
            /// </summary>
            public int State = 0;
            public IFieldList Cursor = null;
            public QueryRunner Reader = null;
            public ColumnList<IPropertyBag> Rows = new ColumnList<IPropertyBag>();
            /// <summary>
            /// Token that this slot's response carried for the following page; it is reset to null
            /// each time a request starts here.
            /// </summary>
            public string NextPageToken = null;
            /// <summary>
            /// Token this slot's request was sent with; it stays null for the first page. It is
            /// used to remove the token from ActiveTokens and to list unread pages on close.
            /// </summary>
            public string Token = null;
            public int Index = 0;
            public long StartTime = 0L;
            public long EndTime = 0L;

            public PageSlot(PageFetcher d)
            {
                owner = d;
            }

            public void OnRowsChanged(ExecutionContext aa, CallParams d)
            {
                // Hands the response values to the owner so the next token can be queued.
                owner.HandleRowsNext(this, d);
            }

            public void OnStateChanged(int aa)
            {
                // Only state 3 stamps EndTime; every other state is ignored.
                if (aa == 3)
                {
                    EndTime = ArrayCopier.e();
                }
            }
        }
    }

    /// <summary>
    /// Fetches one page per read on the calling thread. The next token comes from the bbl queue.
    /// After each response, the token in the last row and any state store tokens are queued for the
    /// next call.
    /// </summary>
    internal sealed class SequentialPageReader : Pager, IQueryCursor
    {
        /// <summary>
        /// Head of the queue after the last read, as reported by CurrentToken; Peek leaves it in
        /// the queue.
        /// </summary>
        private string nextToken;
        /// <summary>
        /// Last token sent or pushed; a token equal to it is not queued again.
        /// </summary>
        private string lastSentToken;

        public SequentialPageReader(QueryDataAccessBase b, HiveConnection d, IVariableScope f, OrderedMap l, EvdeFen.Sql.SQLQuery m, object n, int p) : base(b, d, f, l, m, n, p) { }

        protected internal override ColumnList<IPropertyBag> ReadNextPage()
        {
            // A page stays cached in g until TryNextQuery clears it, so repeated reads do not
            // repeat the request.
            if (this.g != null)
            {
                return this.g;
            }
            string aa = null;

            if (bbl.Count > 0)
            {
                // The token is dequeued here, so each queued token is sent once.
                aa = this.bbl.Dequeue();
            }

            // Apply the next token
            OrderedMap d;
            if (!ExpressionUtil.qV(aa))
            {
                d = Pager.e(this.bbj);
                d.q("rows@next", aa);
                this.lastSentToken = aa;
            }
            else
            {
                // With no queued token the unmodified bbj parameters are sent, which requests the
                // first page.
                d = this.bbj;
            }

            if (this.N == 0L)
            {
                this.N = ArrayCopier.e();
            }

            IFieldList f = this.t.Y(base.h, this.r, d);
            Pager.s(this.bbi, f);

            this.g = f.yt();

            if (this.g.K() > 0)
            {
                IPropertyBag l = this.g.LN(this.g.K() - 1);
                aa = l.OH("rows@next");
                // The token is queued unless it equals the token just sent, so a response that
                // repeats its own token does not make the reader request the same page again.
                if (!ExpressionUtil.qV(aa) && (ExpressionUtil.qV(this.lastSentToken) ? true : !this.lastSentToken.Equals(aa)))
                {
                    bbl.Enqueue(aa);
                }
            }

            // always get from the property
            if (base.h.Of("statestore") != null)
            {
                // State store tokens are queued after the last-row token, so they are requested
                // after it.
                CleanupTask m = (CleanupTask)base.h.Of("statestore");
                TokenList p = (TokenList)m.tN("tokenlist");
                if (p != null)
                {
                    string[] ls = p.TakeTokens();
                    for (int i = 0; i < ls.Length; i++)
                        bbl.Enqueue(ls[i]);
                }
            }

            if (bbl.Count > 0)
            {
                this.nextToken = bbl.Peek();
            }
            else
            {
                this.nextToken = null;
            }

            // aa is the last row's rows@next when rows came back; otherwise it is the token that
            // was sent, which is null for a first request. LogProgress treats an empty value as
            // the end of the query.
            LogProgress(aa, this.g.K());

            this.N = ArrayCopier.e();
            return this.g;
        }

        public override string CurrentToken()
        {
            string aa = this.nextToken;
            return aa;
        }

        //
        // re-run the query with a new next token set if one exists
        //
        public override bool TryNextQuery()
        {
            if ((Licensing.tB.F(c) || Licensing.tB.T(c)))
            {
                return false;
            } //  _mode=SchemaOnly or _mode=SchemaNullRowAppended, can't request next page in this mode

            // Continues only while a token is queued; clearing g makes the next ReadNextPage send
            // a request.
            if (bbl.Count > 0)
            {
                this.g = null;
                return true;
            }
            else return false;
        }

        //
        // Called when the connection is closed... support the query being re-executed after this point.
        //
        public override void Shutdown()
        {
            // After the base shutdown, it sends sys_resultset_close.rsd with every token still
            // queued, meaning tokens that are known but were never requested. Unlike PageFetcher,
            // it sends no iterator id.
            base.Shutdown();

            OrderedMap d = new OrderedMap();
            ColumnList<string> aa = null;

            if (bbl.Count > 0)
            {
                string[] m = this.bbl.ToArray();
                for (int i = 0; i < m.Length; i++)
                {
                    if (aa == null)
                    {
                        aa = new ColumnList<string>();
                    }
                    aa.Add(m[i]);
                }
            }


            if (aa != null)
            {
                d.q("pagetoken", aa);
            }

            QueryRequest ap = QueryRequest.b("sys_resultset_close.rsd", d);
            QueryPipeline p = this.t.n();
            RemoteProcedure ah = p.b(ap.n());

            if (ah != null)
            {
                IVariableScope af = p.i(ap, null);
                p.C(af, ah);
            }
        }

        //
        // Subclasses should call this function when setToken is called
        // Adds the token to the TokenList
        //
        public override void PushPageToken(string d)
        {
            // Uses the same duplicate check as PageFetcher.PushPageToken but with no stopped
            // check. It also sets lastSentToken, so an equal token later found in a response's
            // last row is not queued twice.
            if (ExpressionUtil.qV(d))
            {
                return;
            }
            if (!ExpressionUtil.qV(this.lastSentToken) && this.lastSentToken.Equals(d))
            {
                return;
            }

            this.bbl.Enqueue(d);
            this.lastSentToken = d;
        }

        //
        // Called whenever the adapter has finished reading from the server.  The
        // nextToken is passed directly, it should differ from the _nextToken field
        // by this point.
        //
        private void LogProgress(string aa, int d)
        {
            // An empty token with H > 0 marks the end: the page is logged, then the query is
            // logged with v + d, and d is not added to v. Otherwise d is added to v and only the
            // page is logged. For example, pages of 50 and then 20 with no further token give v =
            // 50 and a query total of 70.
            if (ExpressionUtil.qV(aa) && H > 0)
            {
                MetadataReader.q(this.bbi, aa, d, this.N);
                MetadataReader.T(this.bbi, this.F.GetQuery(), 0, this.v + d, this.H);
            }
            else
            {
                v += d;
                MetadataReader.q(this.bbi, aa, d, this.N);
            }
        }
    }

    /// <summary>
    /// Presents several queries as one cursor. One cursor at a time comes from CreateSlicedResult,
    /// and when it runs out, the next query's cursor replaces it.
    /// </summary>
    internal sealed class QueryChain : IQueryCursor, IAliasRegistry
    {
        /// <summary>
        /// Position in queries of the current cursor; it only moves forward.
        /// </summary>
        private int index;
        private EvdeFen.Sql.SQLQuery[] queries;
        private IQueryCursor current;
        private QueryDataAccessBase dataAccess;
        private EvdeFen.Sql.QueryParameterCollection parameters;
        /// <summary>
        /// mode, cacheMode, userContext, properties and parameters are passed unchanged to every
        /// cursor the chain creates.
        /// </summary>
        private int mode;
        private int cacheMode;
        private string userContext;
        private OrderedMap properties;

        public QueryChain(QueryDataAccessBase a, EvdeFen.Sql.SQLQuery[] c, EvdeFen.Sql.QueryParameterCollection d, int f, int g, string h, OrderedMap i)
        {
            index = 0;
            userContext = h;
            queries = c;
            dataAccess = a;
            mode = f;
            cacheMode = g;
            this.properties = i;
            this.parameters = d;
            // The first query's cursor is created immediately, so the array needs at least one
            // query.
            this.current = dataAccess.CreateSlicedResult(queries[index], this.parameters, mode, cacheMode, userContext, this.properties);
        }

        //
        // Executed as a result of the GetResultSetMetaData and next methods on resulting ResultSet objects
        //
        public ColumnList<IPropertyBag> ReadWithFallback()
        {
            // Reads from the current cursor and keeps advancing through pages and queries while a
            // read yields null or no rows. The caller therefore gets the first non-empty page, or
            // an empty or null result once everything is used up.
            ColumnList<IPropertyBag> a, aa;
            try
            {
                a = current.ReadWithFallback();
            }
            catch (MissingKeyException ex)
            {
                // A MissingKeyException is rethrown unless ThrowsKeyNotFound is true. In that case
                // the chain moves to the next page or query by recursing into this method, and
                // returns an empty page when nothing is left.
                if (!dataAccess.connection.GetBooleanProperty("ThrowsKeyNotFound", false))
                {
                    throw ex;
                }
                if (this.TryNextQuery())
                {
                    a = this.ReadWithFallback();
                }
                else
                {
                    a = new ColumnList<IPropertyBag>();
                }
            }

            while ((a == null || a.K() == 0) && this.TryNextQuery())
            {
                a = current.ReadWithFallback();
            }

            aa = a;
            return aa;
        }

        public string CurrentToken()
        {
            String aa = current.CurrentToken();
            return aa;
        }

        public ColumnList<IPropertyBag> GetRows()
        {
            ColumnList<IPropertyBag> aa = current.GetRows();
            return aa;
        }

        public ColumnCollection GetInfo()
        {
            ColumnCollection aa = current.GetInfo();
            return aa;
        }

        //
        // If the underlying state has run out of work, increment to the next table position
        // and retry on the next load request.
        //
        public bool TryNextQuery()
        {
            // Asks the current cursor first and moves to the next query only when that cursor has
            // no further page. With 3 queries and index at 2, it returns false. After a switch,
            // true means the new cursor has not been read yet.
            if (!current.TryNextQuery())
            {
                if (index + 1 < queries.Length)
                {
                    ++index;
                    EvdeFen.Sql.SQLQuery setQuery = queries[index];
                    current = dataAccess.CreateSlicedResult(setQuery, this.parameters, mode, cacheMode, userContext, this.properties);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        public void Shutdown()
        {
            // Only the current cursor is shut down.
            current.Shutdown();
        }

        public void PushPageToken(string aa)
        {
            // The token is forwarded only when the current cursor is a Pager or a CompositePager;
            // otherwise it is dropped.
            if (current is Pager)
            {
                ((Pager)current).PushPageToken(aa);
            }
            else if (current is CompositePager)
            {
                ((CompositePager)current).PushPageToken(aa);
            }
        }
    }

    /// <summary>
    /// Token store that LoadStateTokens and SequentialPageReader fetch under the tokenlist key and
    /// drain with TakeTokens.
    /// </summary>
    internal class TokenList : vj
    {
        public string[] TakeTokens()
        {
            // Reads the tokens with tokens.s() and then clears the list, so a later call sees only
            // tokens added after this one.
            string[] aa = this.tokens.s();
            this.tokens.Clear();
            string[] d = aa;
            return d;
        }

        //
        // Clears the stored values from the last retrieval.
        //
        public void ClearTokens()
        {
            this.tokens.Clear();
        }

        // tokens we know about, but haven't sent to the server yet
        private ColumnList<string> tokens = new ColumnList<string>();
    }

    /// <summary>
    /// Turns a requested mode into the effective one: Off stays Off, and On drops to Off unless
    /// every check below passes.
    /// </summary>
    internal sealed class ParallelismPolicy
    {

        public static int Off = 0;
        public static int On = 1;
        /// <summary>
        /// Shared instances for the two modes.
        /// </summary>
        public static ParallelismPolicy OnPolicy = new ParallelismPolicy(On);
        public static ParallelismPolicy OffPolicy = new ParallelismPolicy(Off);

        private int mode;

        public ParallelismPolicy(int b)
        {
            mode = b;
        }

        protected internal ParallelismPolicy() : this(Off) { }

        public int ResolveParallelism(EvdeFen.Sql.IDataConnection b, EvdeFen.Sql.SQLQuery c)
        {
            // don't perform background HttpGet if data of the query is not supposed to be saved into a file,
            // or if statement types are not select, or if MaxThreads == 1
            if (this.mode == On)
            {
                // For example, MaxThreads 1 gives Off, while 4 passes this check.
                if (ParseIntOrDefault(b.GetConnectionProperty("MaxThreads"), 5) <= 1)
                {
                    return Off; // loop off for MaxThreads == 1
                }
                if (ExpressionUtil.qV(b.GetConnectionProperty("HTTPTestFile")))
                {
                    return Off; // loop off if HTTPTestFile isn't set
                }
                if (ExpressionUtil.qV(b.GetConnectionProperty("GenerateHTTPTestFile")))
                {
                    return Off; // loop off if GenerateHTTPTestFile isn't set
                }
                EvdeFen.Sql.StatementType d = c.GetQuery().GetStatementType();
                // GETDELETED is accepted alongside SELECT; every other statement type gives Off.
                if (d != EvdeFen.Sql.StatementType.SELECT && d != EvdeFen.Sql.StatementType.GETDELETED)
                {
                    return Off; // loop off if statement type isn't select
                }
            }
            return this.mode; // use constructor argument
        }

        protected internal static int ParseIntOrDefault(string b, int c)
        {
            try
            {
                // Any exception from ExpressionUtil.qq yields the default c.
                return ExpressionUtil.qq(b, c);
            }
            catch (System.Exception)
            {
                return c; // use default on exception
            }
        }
    }

    internal class ParameterizeModifier : EvdeFen.Sql.SqlModifier
    {
        /// <summary>
        /// Turns literal values in the column list and in the criteria into numbered parameters
        /// appended to the statement's parameter list.
        /// </summary>
        protected override EvdeFen.Sql.SqlExpression Visit(EvdeFen.Sql.SqlExpression a)
        {
            if (this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.CRITERIA || this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS)
            {
                if (a is EvdeFen.Sql.SqlValueExpression)
                {
                    EvdeFen.Sql.SqlValueExpression b = (EvdeFen.Sql.SqlValueExpression)a;
                    if (!b.IsParameter())
                    {
                        // Names continue from the current list size: with two parameters already
                        // present, the new one is @3, and the next literal gets @4.
                        String c = "@" + (this._statement.GetParameterList().Size() + 1);
                        EvdeFen.Sql.SqlValueExpression d = new EvdeFen.Sql.SqlValueExpression(c, b.Evaluate());
                        this._statement.GetParameterList().Add(d);
                        return d;
                    }
                }
                else if (a is EvdeFen.Sql.SqlExpressionList)
                {
                    // Each element is visited and written back to the array from GetExprList, and
                    // the original list object is returned.
                    EvdeFen.Sql.SqlExpression[] e = ((EvdeFen.Sql.SqlExpressionList)a).GetExprList();
                    for (int f = 0; f < e.Length; f++)
                    {
                        EvdeFen.Sql.SqlExpression g = e[f];
                        e[f] = this.Visit(g);
                    }
                    return a;
                }
            }
            return base.Visit(a);
        }

        protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn a)
        {
            if (this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS)
            {
                if (a is EvdeFen.Sql.SqlGeneralColumn)
                {
                    EvdeFen.Sql.SqlGeneralColumn b = (EvdeFen.Sql.SqlGeneralColumn)a;
                    if (b.GetValueExpr() != null)
                    {
                        EvdeFen.Sql.SqlExpression c = this.Visit(b.GetValueExpr());
                        // A new column is built only when visiting changed the expression, and it
                        // keeps the column name.
                        if (c != b.GetValueExpr())
                        {
                            return new EvdeFen.Sql.SqlGeneralColumn(b.GetColumnName(), c);
                        }
                    }
                }
            }
            return base.Visit(a);
        }

        protected override EvdeFen.Sql.SqlConditionNode Visit(EvdeFen.Sql.SqlConditionNode a)
        {
            // The whole IS condition is returned without visiting, so neither side of it is
            // parameterised.
            if (a is EvdeFen.Sql.SqlCriteria)
            {
                EvdeFen.Sql.SqlCriteria b = (EvdeFen.Sql.SqlCriteria)a;
                if (EvdeFen.Sql.ComparisonType.IS == b.GetOperator())
                {
                    return a; // do not modify the right-hand expression if it is NULL
                }
            }
            return base.Visit(a);
        }
    }

    /// <summary>
    /// Replaces expressions that can be computed without reading data by literal values. In the
    /// column list, an EXISTS subquery becomes a true or false literal found by running that
    /// subquery.
    /// </summary>
    internal class FormulaEvaluationModifier : EvdeFen.Sql.SqlModifier
    {
        private readonly HiveConnection connection;
        /// <summary>
        /// Created for the first evaluated formula and bound to the statement once, then reused for
        /// later ones.
        /// </summary>
        private ColumnBinder binder;

        public FormulaEvaluationModifier(HiveConnection a)
        {
            connection = a;
        }

        protected override EvdeFen.Sql.SqlExpression Visit(EvdeFen.Sql.SqlExpression a)
        {
            if ((a is EvdeFen.Sql.SqlFormulaColumn) &&
                (this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.CRITERIA || this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS))
            {
                EvdeFen.Sql.SqlFormulaColumn b = (EvdeFen.Sql.SqlFormulaColumn)a;
                string c = null;
                if (this._statement != null)
                {
                    c = _statement.GetTableName();
                }
                // Server-side functions are left for the server, and only formulas whose arguments
                // are all evaluatable are tried.
                bool d = connection.GetFunctionResolver(_statement).IsServerSideFunction(c, b);
                if (AreArgumentsEvaluatable(b.GetParameters()) && !d)
                {
                    ur f = null;
                    try
                    {
                        // A failure here is swallowed and leaves f null, so the formula goes
                        // unchanged to base.Visit.
                        f = ur.E(connection, _statement, b, null, null, null);
                    }
                    catch (System.Exception)
                    {
                    }
                    object g = null;
                    bool h = true;
                    if (f != null)
                    {
                        try
                        {
                            // Evaluated against EmptyResultSet, which has no rows or columns. If
                            // Evaluate throws, h becomes false and the formula falls through to
                            // base.Visit.
                            g = f.Evaluate(new FormulaEvaluationModifier.EmptyResultSet());
                        }
                        catch (Exception)
                        {
                            h = false;
                        }
                        if (h)
                        {
                            if (this.binder == null)
                            {
                                this.binder = new ColumnBinder(connection);
                                this.binder.e(this._statement, null);
                            }
                            EvdeFen.Sql.IFunction aj = f.GetFunction();
                            EvdeFen.Sql.IFunctionArg l = ColumnMetadataVisitor.PrepareFunctionArg(aj, b, binder, null);
                            int m;
                            // The type code comes from the dynamic binding when there is one,
                            // otherwise from the static binding.
                            if (l.GetDynamicBinding() != null)
                                m = l.GetDynamicBinding().GetDataType();
                            else
                                m = l.GetStaticBinding().GetDataType();

                            EvdeFen.Sql.SqlValue n;
                            // Codes 5, 6 and 17 take the SourceDatetimeStringFormat option, which
                            // defaults to DEFAULTDATETIMEFORMAT; every other code gets
                            // DEFAULTDATETIMEFORMAT directly.
                            if (m == 5
                                || m == 6
                                || m == 17)
                            {
                                n = new EvdeFen.Sql.SqlValue(m, g, SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.SourceDatetimeStringFormat, EvdeFen.Sql.SqlValue.DEFAULTDATETIMEFORMAT));
                            }
                            else
                            {
                                n = new EvdeFen.Sql.SqlValue(m, g, EvdeFen.Sql.SqlValue.DEFAULTDATETIMEFORMAT);
                            }

                            EvdeFen.Sql.SqlExpression o = new EvdeFen.Sql.SqlValueExpression(n);
                            return o;
                        }
                    }
                }
            }
            else if (a is EvdeFen.Sql.SqlConditionExists && this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS)
            {
                EvdeFen.Sql.SqlConditionExists p = (EvdeFen.Sql.SqlConditionExists)a;
                EvdeFen.Sql.SqlQueryStatement r = p.GetSubQuery();
                if (r != null)
                {
                    // The subquery is rendered to SQL text with parameter values resolved in, then
                    // passed to CommandFactory().N, and the result of Pv(null) is checked.
                    EvdeFen.Sql.SqlBuilder u = EvdeFen.Sql.SqlBuilder.CreateBuilder();
                    u.GetBuildOptions().SetResolveParameterValues(true);
                    u.SetStatement(r);
                    string v = u.Build();
                    CommandExecutor w = new CommandFactory().N(connection, 1, v);

                    EvdeFen.Sql.IResultSet x = w.Pv(null);
                    // Only the existence of a first row matters: any row gives true, and none
                    // gives false.
                    if (x.Next())
                    {
                        return new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.BOOLEAN, "true");
                    }
                    else
                    {
                        return new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.BOOLEAN, "false");
                    }

                }
            }

            return base.Visit(a);
        }

        protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn a)
        {
            if (this._clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS)
            {
                // allow for Functions in aggregates such as: SELECT COUNT(*)/86400 AS "Total" FROM Test_Table
                if (a is EvdeFen.Sql.SqlGeneralColumn)
                {
                    EvdeFen.Sql.SqlGeneralColumn b = (EvdeFen.Sql.SqlGeneralColumn)a;
                    EvdeFen.Sql.SqlExpression c = b.GetValueExpr();
                    if (c != null && c is EvdeFen.Sql.SqlFormulaColumn)
                    {
                        // The formula is visited even if it stays unchanged, and the new column
                        // keeps the original table and name.
                        return new EvdeFen.Sql.SqlGeneralColumn(b.GetTable(), b.GetColumnName(), this.Visit(c));
                    }
                }
            }
            return base.Visit(a);
        }

        private static bool AreArgumentsEvaluatable(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> a)
        {
            // Recurses into nested formulas. A null argument counts as evaluatable, and an empty
            // collection gives true. For F(1, G(x)) where x is not evaluatable, G's check returns
            // false and so does F's.
            bool b = true;

            for (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlExpression> c = a.GetEnumerator(); c.MoveNext();)
            {
                EvdeFen.Sql.SqlExpression d = c.Current;

                if (d is EvdeFen.Sql.SqlFormulaColumn)
                {
                    b = FormulaEvaluationModifier.AreArgumentsEvaluatable(((EvdeFen.Sql.SqlFormulaColumn)d).GetParameters());
                    if (!b)
                    {
                        break;
                    }
                }
                else if (d != null && !d.IsEvaluatable())
                {
                    b = false;
                    break;
                }
            }

            return b;
        }

        /// <summary>
        /// Row source for local evaluation: it reports no rows and no columns, and reading a value
        /// throws.
        /// </summary>
        private sealed class EmptyResultSet : EvdeFen.Sql.IResultSet
        {
            public bool Previous() { return false; }//unimplemented 
            public bool Next() { return false; }//unimplemented 
            public bool Absolute(int row) { return false; }//unimplemented 
            public void Close() { } //unimplemented
            public EvdeFen.Sql.ColumnInfo[] GetMetadata() { return new EvdeFen.Sql.ColumnInfo[0]; }//unimplemented
            public Object GetValue(int columnIndex) { throw Localizer.a("PreEvalResultSet", "Feature is not supported."); }//unimplemented
            public Object GetValue(int columnIndex, int type) { throw Localizer.a("PreEvalResultSet", "Feature is not supported."); }//unimplemented
            public int GetColumnCount() { return 0; } //unimplemented
            public int GetRowsAffected() { return 0; }//unimplemented
            public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher) { }//Not Supported
        }
    }

    internal class EmptyHolder
    {
    }

}
