/*
 * Holds the filter and paging settings for employee queries and turns them into SQL. The
 * constructor fills in defaults, then derives Top from the page size and StrUdf from the
 * user-defined fields listed for the given table. The count methods and the changed-id method read
 * the shared session and the filter properties, and all of them need a non-null session. The
 * intended flow is to get the changed employee ids from GetTotalEmployeeIdsChangedSinceView and
 * then pass them to GetEmpIdChangedSinceViewByPaging. That second call splices the ids and Top
 * into its SQL text and pages with row_number.
 */
using NHibernate;
using NHibernate.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DorriRex
{
    public class GetEmpViewParam
    {
        /// <summary>
        /// Values are compared against iFieldType from _rtblUserDict in GetUdfList, and any type
        /// code not listed here falls to the generic varchar cast there.
        /// </summary>
        private enum FieldType
        {
            Alpha = 0,
            Date = 3,
            Boolean = 4,
            Memo = 5
        }

        public string EmpCode { get; set; }
        public int IncludeTerminated { get; set; }
        public int OnlyAnnualisedSalary { get; set; }
        /// <summary>
        /// Get-only, so it is fixed in the constructor and depends on IncludeTerminated.
        /// </summary>
        public DateTime TerminatedSince { get; }
        public DateTime FromDate { get; set; }
        public int Page { get; set; }
        public int PageSize { get; set; }
        /// <summary>
        /// Either "TOP(n) " with a trailing space or empty, and it is spliced as text into the
        /// paging query.
        /// </summary>
        public string Top { get; set; }

        /// <summary>
        /// SQL expression text built by GetUdfList: empty when there is no session or table name,
        /// "''" when the table has no user fields, and null if the lookup failed.
        /// </summary>
        public string StrUdf { get; set; }

        private ISession _session { get; set; }
        private string _tblName { get; set; }

        /// <summary>
        /// Every argument is optional. Top and StrUdf are computed last because they read PageSize,
        /// _session and _tblName, which must already be set.
        /// </summary>
        public GetEmpViewParam(ISession session = null, string tblName = null, string empCode = null, int? includeTerminated = null, DateTime? fromDate = null, int? page = null, int? pageSize = null, DateTime? terminatedSince = null, int? onlyAnnualisedSalary = null)
        {
            EmpCode = empCode ?? string.Empty;
            IncludeTerminated = includeTerminated ?? 1;
            OnlyAnnualisedSalary = onlyAnnualisedSalary ?? 0;
            // A caller's terminatedSince is kept only when terminated employees are included;
            // otherwise the 1900/01/01 default is forced, which the changed-id queries treat as no
            // termination filter.
            if (IncludeTerminated == 1)
            {
                TerminatedSince = terminatedSince ?? DateTime.Parse("1900/01/01");
            }
            else
            {
                TerminatedSince = DateTime.Parse("1900/01/01");
            }
            FromDate = fromDate ?? DateTime.Parse("1900/01/01");
            Page = page ?? 1;
            // A page size of 0 means no paging: Top becomes empty and the paging query's row
            // filter lets every row through.
            PageSize = pageSize ?? 0;
            _session = session;
            _tblName = tblName;
            Top = GetTopValue(PageSize);
            StrUdf = GetUdfList(_session, _tblName);
        }

        /// <summary>
        /// For example, 50 gives "TOP(50) ", while 0 or any negative size gives an empty string.
        /// </summary>
        public string GetTopValue(int pageSize)
        {
            var top = string.Empty;
            if (pageSize > 0)
            {
                top = "TOP(" + pageSize.ToString() + ") ";
            }
            else
            {
                top = "";
            }
            return top;
        }

        /// <summary>
        /// Builds one SQL string expression that joins each user field as name=value pairs
        /// separated by ';'. The leading quote opens a literal that every fragment closes. For
        /// alpha field A then boolean field B the result is 'A="' + ISNULL(cast(A as varchar(250)),
        /// '') + '"' +';B=' + ISNULL((case B when 0 then 'False' else 'True' end), ''), which
        /// yields text such as A="x";B=True. Alpha and memo values are wrapped in double quotes,
        /// and dates use convert style 111.
        /// </summary>
        public string GetUdfList(ISession session, string tblName)
        {
            var udf = string.Empty;
            var strPayrLocal = string.Empty;
            var strquery = "SELECT cFieldName, iFieldType FROM _rtblUserDict WHERE cTableName = :tblName";
            // With no session or table name it returns an empty string, not the "''" literal.
            if (session == null || tblName == null)
            {
                return strPayrLocal;
            }
            try
            {
                var rows = session.CreateSQLQuery(strquery).SetString("tblName", tblName).List<object[]>();
                foreach (var row in rows)
                {
                    var iFieldType = row[1];
                    var iFieldName = row[0];
                    if (Convert.ToInt16(iFieldType) == (int)FieldType.Alpha) //alpha
                    {
                        udf = $"{iFieldName}=\"\' + ISNULL(cast({iFieldName.ToString().Replace("\"", "\"\"")} as varchar(250)), '') + \'\"\'";

                    }
                    else if (Convert.ToInt16(iFieldType) == (int)FieldType.Boolean) // boolean
                    {
                        udf = $"{iFieldName}=' + ISNULL((case {iFieldName} when 0 then 'False' else 'True' end), '')";

                    }
                    else if (Convert.ToInt16(iFieldType) == (int)FieldType.Date) // Date
                    {
                        udf = $"{iFieldName}=' + ISNULL(convert(varchar,{iFieldName} ,111), '')";

                    }
                    else if (Convert.ToInt16(iFieldType) == (int)FieldType.Memo) // MEMO
                    {
                        udf = $"{iFieldName}=\"\' + ISNULL(cast({iFieldName.ToString().Replace("\"", "\"\"")} as varchar(250)), '') + \'\"\'";
                    }
                    else
                    {
                        udf = $"{iFieldName}=' + ISNULL(cast({iFieldName} as varchar), '') ";
                    }
                    if (strPayrLocal == string.Empty)
                    {
                        strPayrLocal = "\'" + udf;
                    }
                    else
                    {
                        strPayrLocal += " +';" + udf;
                    }

                }
                // "''" is a SQL empty-string literal, so the result stays a valid expression when
                // the table has no user fields.
                if (strPayrLocal == string.Empty)
                {
                    strPayrLocal = "''";
                }
                return strPayrLocal;
            }
            catch (Exception ex)
            {
                // Failures are swallowed: the message goes to the console and null is returned
                // instead of an exception.
                Console.Write(ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Counts employees matching EmpCode, where an empty code matches everyone. Employees who
        /// are not terminated always count. Terminated ones count only when IncludeTerminated is 1
        /// and their termination date is on or after FromDate. When OnlyAnnualisedSalary is 1, only
        /// annualised-salary employees are counted. If no row comes back the result is 0, and
        /// errors are logged and rethrown.
        /// </summary>
        public int GetTotalRecEmpView()
        {
            try
            {
                var query = _session.CreateSQLQuery($@" declare @emp varchar(8); set @emp = :pEmpCode;
                        declare @term char; set @term = :pIncludeTerminated; 
                        declare @from varchar(12); set @from = :pFromDate;
                        declare @onlyAnnualisedSalary char; set @onlyAnnualisedSalary = :pOnlyAnnualisedSalary; 
                        select count(*) as [count] from _iptblEmployee E 
                        where (E.cEmpCode = @emp or  @emp  = '') 
                        and ((@term = 1 and E.dTerminationDate >= @from) or E.bTerminated = 0) 
                        and ((@onlyAnnualisedSalary = 1 and E.bIsAnnualisedSalary = 1) or @onlyAnnualisedSalary = 0) ")
                        .SetParameter("pEmpCode", EmpCode)
                        .SetParameter("pIncludeTerminated", IncludeTerminated)
                        .SetParameter("pFromDate", FromDate)
                        .SetParameter("pOnlyAnnualisedSalary", OnlyAnnualisedSalary)
                        .List<int>();

                return query.Count > 0 ? query[0] : 0;
            }
            catch (Exception ex)
            {
                Console.Write(ex.Message);
                throw;
            }
        }
        public int GetTotalRecEmpChangedView()
        {
            try
            {
                var query = _session.CreateSQLQuery($@" declare @emp varchar(8); set @emp = :pEmpCode;
                        declare @term char; set @term = :pIncludeTerminated; 
                        declare @terminatedSinceDate varchar(30); set @terminatedSinceDate = :pTerminatedSinceDate;
                        declare @from varchar(12); set @from = :pFromDate;
                        declare @onlyAnnualisedSalary char; set @onlyAnnualisedSalary = :pOnlyAnnualisedSalary; 

                        select count(*) as [count] from _iptblEmployee E 
                        where ((E.idEmployee in (select distinct cast(cTableID as int) as idEmployee from _etblAudit A 
			                     where  (cTableName = '_iptblEmployee' and (A.dUpdateDate >  @from or @from = '1900/Jan/01'))))
			                    and (@term = 1 or E.bTerminated = 0))
                        and ((@onlyAnnualisedSalary = 1 and E.bIsAnnualisedSalary = 1) or @onlyAnnualisedSalary = 0) 
                        AND (@terminatedSinceDate = '1900/Jan/01'
                                    OR E.dTerminationDate IS NULL
                                    OR E.dTerminationDate >= @terminatedSinceDate)")
                        .SetParameter("pEmpCode", EmpCode)
                        .SetParameter("pIncludeTerminated", IncludeTerminated)
                        .SetParameter("pTerminatedSinceDate", TerminatedSince)
                        .SetParameter("pFromDate", FromDate)
                        .SetParameter("pOnlyAnnualisedSalary", OnlyAnnualisedSalary)
                        .List<int>();

                return query.Count > 0 ? query[0] : 0;
            }
            catch (Exception ex)
            {
                Console.Write(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// When FromDate is 20 or more calendar years before the current UTC year, for example the
        /// 1900 default, the simple query runs. It takes every employee-table audit row with no
        /// field filter. A more recent FromDate uses the detailed query, which also looks at
        /// super-fund and leave audit rows but only for the listed field names. Both apply the same
        /// terminated and TerminatedSince filters and return ids in ascending order.
        /// </summary>
        public int[] GetTotalEmployeeIdsChangedSinceView()
        {
            string query;
            if ((DateTime.UtcNow.Date.Year - FromDate.Year) >= 20)
            {
                query =
                    $@"declare @term char;
                    set @term = :pIncludeTerminated;
                    declare @terminatedSinceDate varchar(30);
                    set @terminatedSinceDate = :pTerminatedSinceDate;
                    declare @from varchar(12);
                    set @from = :pFromDate;
                            
                    declare @TempEmpId TABLE 
                    ( 
                        EmpId int not null
                    )

                    insert into @TempEmpId (EmpId)
                    select distinct cast(cTableID as int) from _etblAudit where (dUpdateDate > @from or @from = '1900/Jan/01') and cTableName in ('_iptblEmployee')

                    select idEmployee from _iptblEmployee E
                    join @TempEmpId T on T.EmpId = E.idEmployee
                    where (@term = 1 or E.bTerminated = 0)
                    and (@terminatedSinceDate = '1900/Jan/01' or E.dTerminationDate IS NULL or E.dTerminationDate >= @terminatedSinceDate)
                    order by idEmployee";
            }
            else
            {
                // Super-fund and leave audit rows are mapped to their owning employee through
                // iEmployeeID, and rows without an owner (iEmployeeID not above 0) are dropped.
                // One employee can be inserted into @TempEmpId up to three times, so the final
                // group by EmpId returns each id once.
                query =
                    $@"declare @term char;
                        set @term = :pIncludeTerminated;
                        declare @terminatedSinceDate varchar(30);
                        set @terminatedSinceDate = :pTerminatedSinceDate;
                        declare @from varchar(12);
                        set @from = :pFromDate;

                        declare @TempAudit TABLE 
                        ( 
                            cTableID int,
                            cTableName varchar(50)
                        ) 

                        declare @TempEmpId TABLE 
                        ( 
                            EmpId int not null
                        )

                        insert into @TempAudit (cTableID, cTableName)
                        select  cast(cTableID as int), cTableName 
	                        from _etblAudit where (dUpdateDate > @from or @from = '1900/Jan/01') 
	                        and cTableName in ('_iptblEmployee', '_iptblEmployeeSuperFunds', '_iptblEmployeeLeave')
	                        and (cFieldName in ('cEmpCode',
						                        'dHiredDate',
						                        'dTerminationDate',
						                        'iEmploymentTypeID',
						                        'iJobClassificationID',
						                        'iDefaultCostAccount',
						                        'iLocationID',
						                        'iPayPointID',
						                        'iPayClassID',
						                        'bAusResident',
						                        'bWorkingHolidayMaker',
						                        'iHecsSfssDebt',
						                        'iNumberChildren',
						                        'fNormalHours',
						                        'fYearlySalary',
						                        'fNormalRate',
						                        'cTFN',
						                        'iFundID',
						                        'cMembershipNumber',
						                        'dDateJoined',

						                        'iLeaveType',
						                        'fTakenHours',
						                        'fPre78EntHours',
						                        'dPostProDate',
						                        'iChangeAgentID',
						                        'bFirstEntPeriod',
						                        'dCurrentAccrualDate',
						                        'fPreEntHours',
						                        'dTakenDate',
						                        'iNonEntMonths',
						                        'fPostProHours',
						                        'idEmployeeLeave',
						                        'fLeaveShifts',
						                        'iCostAccountID',
						                        'fYearToDateLoading',
						                        'iLeaveLoadingClassID',
						                        'bSuspendEnt',
						                        'fPostEntHours',
						                        'dPostEntDate',
						                        'bNonEntMet',
						                        'iEmployeeID',
						                        'dSuspendTo',
						                        'iLeaveClassID',
						                        'dSuspendFrom',
						                        'fCurrentAccrualHours',
						                        'bGrant'
						                        )
			                        )
			                        group by cTableID, cTableName


                        insert into @TempEmpId (EmpId)
                        select E.idEmployee from @TempAudit T1
                        join _iptblEmployee E on E.idEmployee = T1.cTableID  and T1.cTableName = '_iptblEmployee'
                        group by E.idEmployee

                        insert into @TempEmpId (EmpId)
                        select SF.iEmployeeID from @TempAudit T1
                        join _iptblEmployeeSuperFunds SF on SF.idEmployeeSuperFund = T1.cTableID and T1.cTableName = '_iptblEmployeeSuperFunds' and  SF.iEmployeeID > 0
                        group by SF.iEmployeeID 

                        insert into @TempEmpId (EmpId)
                        select EL.iEmployeeID from @TempAudit T1
                        join _iptblEmployeeLeave EL on EL.idEmployeeLeave = T1.cTableID and T1.cTableName = '_iptblEmployeeLeave' and EL.iEmployeeID > 0
                        group by EL.iEmployeeID 

                        select EmpId from @TempEmpId T
                        join _iptblEmployee E on E.idEmployee = T.EmpId
	                        and (@term = 1 or bTerminated = 0)
                        and (@terminatedSinceDate = '1900/Jan/01' or dTerminationDate IS NULL or dTerminationDate >= @terminatedSinceDate)
 
                        group by EmpId order by EmpId";
            }

            try
            {
                var query2 = _session.CreateSQLQuery(query)
                    .SetParameter("pIncludeTerminated", IncludeTerminated)
                    .SetParameter("pTerminatedSinceDate", TerminatedSince)
                    .SetParameter("pFromDate", FromDate)
                    .List<int>();
                // An empty result gives an empty array, never null.
                return query2.Count > 0 ? query2.ToArray() : new int[] { };
            }
            catch (Exception ex)
            {
                Console.Write(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Returns the table's create_date from sys.tables, or null when no table has that name or
        /// the query fails. A null name is looked up as an empty string.
        /// </summary>
        private DateTime? GetTableCreateDate(string tableName)
        {
            const string createDateCommand = "select create_date AS CreateDate from sys.tables where name = :tableName";
            try
            {
                var dbValue = _session.CreateSQLQuery(createDateCommand).SetString("tableName", tableName ?? string.Empty).UniqueResult();
                if (dbValue != null)
                {
                    return (DateTime)dbValue;
                }

                return null;
            }
            catch
            {
                return null;
            }
        }


        /// <summary>
        /// Returns one page of the given employee ids in ascending order. The ids and Top are
        /// substituted as text, while page and page size are bound parameters. Rows with row_number
        /// above (Page-1) × PageSize are kept and Top caps how many come back, so Page 3 with
        /// PageSize 50 skips 100 rows and returns rows 101 to 150. With PageSize 0, Top is empty
        /// and the "= 0" test passes every row. The inner TOP 100000 caps the candidate rows.
        /// </summary>
        public IEnumerable<int> GetEmpIdChangedSinceViewByPaging(int[] totalEmpIds)
        {
            var empIds = string.Join(",", totalEmpIds);
            // An empty array would leave "in ()", which is invalid SQL, so "''" is used instead
            // and yields no rows.
            if (totalEmpIds.Length < 1)
            {
                empIds = "''";
            }
            string query =
                $@"declare @page int;
                set @page = :pPage;
                declare @pageSize int;
                set @pageSize = :pPageSize;
                
                SELECT @Top * FROM (
                    SELECT *, row_number() OVER (ORDER BY [EmpView].[idEmployee] ASC) 
                    AS [row_number] FROM (
                        select Top 100000 idEmployee from _iptblEmployee
                    where idEmployee in (@pIds)
                    )  AS [EmpView])  AS [EmpView] 
                where [EmpView].[row_number] > cast(((@page-1) * @pageSize) as varchar(9)) or cast(@pageSize as varchar(9)) = 0
                order by [EmpView].idEmployee";

            try
            {
                // @Top and @pIds are literal tokens in the text and are not SQL parameters, so
                // they must be replaced before the query is created.
                query = query.Replace("@Top", Top).Replace("@pIds",  empIds);

                // Each row holds idEmployee followed by row_number, so item[0] is the employee id.
                return _session.CreateSQLQuery(query)
                    .SetParameter("pPage", Page)
                    .SetParameter("pPageSize", PageSize)
                    .List().Cast<object[]>().Select(item => (int)item[0]).ToList();
            }
            catch (Exception ex)
            {
                Console.Write(ex.Message);
                throw;
            }
        }
    }

}
