/*
 * Serves forward-only rows from an underlying result set, where one source row can yield several
 * rows. A fixed set of builders moves between a pending queue and an active queue. Next fetches a
 * source row and re-queues every builder, then lets Advance move builders from pending to active
 * while tB() holds. Later calls reuse the same source row until Advance fails, and only then fetch
 * again. ReadValue reads column values through the reader array. Column metadata is built once
 * from the readers, so R[i] describes readers[i].
 */
namespace Licensing
{
    using EvdeFen.Sql;

    internal sealed class BufferedResultReader : ResultSetBase
    {
        /// <summary>
        /// Passes a null statement and a null executor to the base. needsFetch starts true and
        /// rowNumber at -1, so the first Next both fetches and reports row 0. Column metadata must
        /// be built here because ReadValue looks up R when asked for type -99.
        /// </summary>
        public BufferedResultReader(EvdeFen.Sql.IResultSet resultSet, HiveConnection connection, IResultReader[] listCds, ISqlColumnBuilder[] listRds) : base((EvdeFen.Sql.SqlStatement) null, connection, (CommandExecutor) null)
        {
            this.resultSet = resultSet;
            this.readers = listCds;
            this.builders = listRds;
            this.needsFetch = true;
            this.pending = new RowQueue<ISqlColumnBuilder>();
            this.active = new RowQueue<ISqlColumnBuilder>();
            this.rowNumber = -1;
            base.R = this.BuildColumnInfo();
            this.convertDateTimeToGmt = connection.GetBooleanProperty("convertdatetimetogmt", false);
        }

        /// <summary>
        /// Always false, so moving backwards is not supported.
        /// </summary>
        public override bool Previous()
        {
            bool bo = false;
            return bo;
        }

        /// <summary>
        /// Trace: the first call fetches, Advance succeeds, rowNumber goes from -1 to 0 and true is
        /// returned. A later call with needsFetch false tries Advance on the same source row. If
        /// that fails, needsFetch is set, the next source row is fetched and Advance runs once
        /// more, and its own result is ignored. False comes only from a failed fetch, and rowNumber
        /// then stays unchanged.
        /// </summary>
        public override bool Next()
        {
            bool result;
            bool current = this.needsFetch;

            if (current)
            {
                result = this.FetchRow();

                if (!result)
                {
                    return false;
                }
            }

            result = this.Advance();
            this.needsFetch = !result;
            current = this.needsFetch;

            if (current)
            {
                result = this.FetchRow();
                current = !result;

                if (!current)
                {
                    this.Advance();
                }
            }

            current = !result;

            if (!current)
            {
                this.rowNumber++;
            }

            return result;
        }

        /// <summary>
        /// Always false, so positioning by row number is not supported.
        /// </summary>
        public override bool Absolute(int en)
        {
            bool bo = false;
            return bo;
        }

        /// <summary>
        /// Closes the source set, which any copy made by CreateCopy shares.
        /// </summary>
        public override void Close()
        {
            this.resultSet.Close();
        }

        /// <summary>
        /// Returns -1 before the first successful Next; it counts rows returned by Next, not source
        /// rows.
        /// </summary>
        public override int GetRowNumber()
        {
            int ol = this.rowNumber;
            return ol;
        }

        public override int GetRowsAffected()
        {
            int ic = this.resultSet.GetRowsAffected();
            return ic;
        }

        public override void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher)
        {
            this.resultSet.AddNextPageWatcher(watcher);
        }

        /// <summary>
        /// The copy shares the source set, readers and builders but starts with fresh queues,
        /// needsFetch true and rowNumber -1. Next on either object therefore calls Next on the same
        /// source.
        /// </summary>
        public override ResultSetBase CreateCopy()
        {
            ResultSetBase copiedResultSet = new BufferedResultReader(this.resultSet, this.m, this.readers, this.builders);
            return copiedResultSet;
        }

        /// <summary>
        /// An index outside the reader array yields null instead of throwing. When tG() holds, the
        /// reader produces the value itself through Ay; otherwise its text from tc is converted by
        /// ValueConverter2.n.
        /// </summary>
        protected internal override object ReadValue(int listPosition, int targetType, int scale)
        {
            IResultReader cd;
            string val;
            object result;
            bool current = listPosition >= 0 && listPosition < this.readers.Length;

            if (!current)
            {
                result = null;
            }
            else
            {
                cd = this.readers[listPosition];
                current = !cd.tG();

                if (!current)
                {
                    result = cd.Ay(this.resultSet, targetType);
                }
                else
                {
                    val = cd.tc(this.resultSet);
                    // A targetType of -99 is replaced by the column's type from R; for example,
                    // ReadValue(2, -99, 0) converts with R[2].GetDataType().
                    current = !(targetType == -99);

                    if (!current)
                    {
                        targetType = base.R[listPosition].GetDataType();
                    }

                    try
                    {
                        result = ValueConverter2.n(val, targetType, scale, this.convertDateTimeToGmt);
                    }
                    catch (System.Exception ex)
                    {
                        // If J accepts the target type, a conversion failure is logged through m
                        // when m is set, and the value reads as null. For any other type the
                        // exception reaches the caller.
                        current = !this.J(targetType);

                        if (!current)
                        {
                            current = this.m == null;

                            if (!current)
                            {
                                this.m.LogMessage(ErrorFormatter.e(ex), 0);
                            }

                            result = null;
                        }
                        else
                        {
                            throw ex;
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Builds one ColumnInfo per reader, in reader order, taken from tN().
        /// </summary>
        private EvdeFen.Sql.ColumnInfo[] BuildColumnInfo()
        {
            EvdeFen.Sql.ColumnInfo[] info = new EvdeFen.Sql.ColumnInfo[this.readers.Length];

            for (int i = 0; i < info.Length; i++)
            {
                info[i] = this.readers[i].tN();
            }

            return info;
        }

        /// <summary>
        /// Takes builders from active until one whose tB() holds; that one is put back and the
        /// result is true. Each builder passed over gets tU(false) and returns to pending.
        /// </summary>
        private bool RestoreActive()
        {
            while (!this.active.o())
            {
                ISqlColumnBuilder remainRowData = this.active.l();

                bool current = remainRowData.tB();

                if (current)
                {
                    this.active.M(remainRowData);
                    return true;
                }

                remainRowData.tU(false);
                this.pending.M(remainRowData);
            }

            return false;
        }

        /// <summary>
        /// When pending.o() holds, a builder must first be recovered from active, or there is no
        /// further row. Then each pending builder whose tB() holds moves to active. The first that
        /// fails is reset with tU(false) and put back, and the result falls to RestoreActive.
        /// </summary>
        private bool Advance()
        {
            ISqlColumnBuilder currentRowData;
            bool temp;
            bool current = !this.pending.o();

            if (!current)
            {
                current = this.RestoreActive();

                if (!current)
                {
                    return false;
                }
            }

            while (this.pending.V() > 0)
            {
                currentRowData = this.pending.l();
                temp = currentRowData.tB();
                current = temp;

                if (!current)
                {
                    currentRowData.tU(false);
                    this.pending.M(currentRowData);
                    return this.RestoreActive();
                }

                this.active.M(currentRowData);
            }

            return true;
        }

        /// <summary>
        /// Clears needsFetch first, then advances the source and rebuilds both queues even when the
        /// source returned no row. Builders get tU(true) and are pushed from last to first.
        /// </summary>
        private bool FetchRow()
        {
            this.needsFetch = false;
            bool ret = this.resultSet.Next();
            this.pending.a();
            this.active.a();

            for (int i = this.builders.Length - 1; i >= 0; i--)
            {
                this.builders[i].tU(true);
                this.pending.M(this.builders[i]);
            }

            return ret;
        }

        private EvdeFen.Sql.IResultSet resultSet;

        private IResultReader[] readers;

        private ISqlColumnBuilder[] builders;

        /// <summary>
        /// True when Next must pull a new source row before advancing.
        /// </summary>
        private bool needsFetch;

        /// <summary>
        /// Holds builders not yet accepted for the current source row; active holds those whose
        /// tB() held.
        /// </summary>
        private RowQueue<ISqlColumnBuilder> pending;

        private RowQueue<ISqlColumnBuilder> active;

        /// <summary>
        /// Zero-based index of the last row Next returned.
        /// </summary>
        private int rowNumber;

        /// <summary>
        /// Read once from the convertdatetimetogmt property (default false) and passed to every
        /// text conversion.
        /// </summary>
        private bool convertDateTimeToGmt;
    }
}
