/*
 * Holds SQL statements for an Access database as string constants. They cover paged employee
 * detail views; bank, super, allowance and leave views; audit-based change detection; lookup
 * lists; single-touch payroll event reads and their error updates; SbrConnection and log inserts;
 * and payslip PDF reads. No constant runs on its own. Colon-prefixed names such as :pEmpNo must be
 * bound as parameters, and any {0} or {1} format item must be replaced by string formatting before
 * execution, because braces are not valid SQL. Many statements repeat the same building blocks,
 * such as the RowNum paging frame, the second-phone subquery and the six-level department and
 * location path, so a change to one usually has to be repeated in its siblings.
 */
using System;
using System.Linq;

namespace EvlaVo.Utils
{
    /// <summary>
    /// Groups the statements under one type. Each member is a public const string, which C# copies
    /// into every assembly that reads it, so an edited statement reaches another assembly only when
    /// that assembly is rebuilt. The text follows Access SQL rules: IIF instead of CASE, each JOIN
    /// wrapped in its own parentheses when more than two tables are joined, square brackets around
    /// names such as Default, Position, Grant and Location, and true or false written as Boolean
    /// literals.
    /// </summary>
    public class AccessSqls
    {
        /// <summary>
        /// The constructor body is empty. Constants are static members, so they are read as
        /// AccessSqls.AccSqlEmpView without any instance, and an instance carries no state that
        /// could change the returned text.
        /// </summary>
        public AccessSqls()
        {

        }
        /// <summary>
        /// Returns one page of employees with their default email, two phones, default pay rate,
        /// department path and location path. RowNum is a correlated COUNT of employees that pass
        /// the same employee-number and termination filters and whose Id is not greater than this
        /// row's Id, so the filtered rows are numbered 1, 2, 3 in Id order. The outer WHERE keeps
        /// RowNum above CINT((pPage-1)*pPageSize) and up to CINT(pPage*pPageSize). Page 3 with size
        /// 20 gives rows 41 to 60, and page 1 starts after 0. Since numbering follows Id while the
        /// inner ORDER BY uses EmployeeNo, each page is a slice by Id.
        /// </summary>
        public const string AccSqlWeLveBalEmpView =
                      "SELECT  * FROM (                                                       " +
                                    "SELECT (SELECT COUNT(*) FROM Employee emp WHERE E.Id>=emp.Id           " +
                                    "and (emp.EmployeeNo = :pEmpNo OR :pEmpNo = '') AND ((:pTerm = 1 AND emp.TerminateDate >= :pFromDate) OR emp.TerminateDate IS NULL)            " +
                                    ") AS RowNum,             " +
                                    "E.Id,                                                                  " +
                                    "E.EmployeeNo,                                                          " +
                                    "E.LastName,             E.FirstName,            E.SecondName,           E.Title,                E.JobTitle,             E.KnownAs,             " +
                                    "E.HomeAddress,          E.HomeCity,             E.HomeState,            E.HomePostcode,         E.HomeCountry,          " +
                                    "E.PostalAddress,        E.PostalCity,           E.PostalState,          E.PostalPostcode,      E.PostalCountry,\t   E.Birthday,             E.Gender,              E.MaritalStatus,       " +
                                    "L.Name AS [Location],      P.Description AS [PayPeriod],      " +
                                    "IIF (E.EmploymentCategory = 0, 'FullTime', IIF(E.EmploymentCategory = 1, 'PartTime', IIF (E.EmploymentCategory = 2, 'Casual'))) AS [EmploymentCategory],       " +
                                    "E.EmploymentDate,         E.AwardDate,               E.TerminateDate,           E.TerminateReason,         E.AwardKey, \t           E.Salaried,                " +
                                    "E.TaxKey,                  E.SecondaryTaxKey,         E.TertiaryTaxKey,          E.ForthTaxKey,             E.FifthTaxKey,             E.TaxAdjustment,           E.TaxFileNo,               " +
                                    "E.CanProvideTFNToSuperFund,        E.NonAustralianResident,           E.TimeCardNo,                      E.GLCode,                          E.SecurityPassNo,                  E.UserPassword,                    " +
                                    "E.Notes,                           E.NormalDayHours,                  E.NormalDayHoursUseAward,          E.StandardPayHours * 24 AS StandardPayHours,                " +
                                    "IIF(E.IsStandardPays>0, true, false) AS [IsStandardPays],                  EE.EmailAddress AS [DefaultEmail],                     EE1.EmailAddress AS [DefaultEmailUsedForPayslips],     " +
                                    "EP.Phone AS [Telephone1],                              EP.Description AS [Telephone1Description],             Tel2.Phone AS [Telephone2],                             Tel2.Description AS [Telephone2Description],           " +
                                    "ED.PayRateKey AS [DefaultPayRate],                  (select amount from Todays_Payrates where payratekey = ED.PayRateKey) AS [DefaultPayRateAmount],                  D.Name AS [DefaultDepartment] \t\t\t            " +
                                    "FROM (((((((((Employee AS E  )                                                                " +
                                    "LEFT JOIN PayPeriod AS P ON E.PayPeriodId = P.Id)                                          " +
                                    "LEFT JOIN EmpDepart AS ED ON (E.Id = ED.EmployeeId AND ED.DefaultDepartment = true))       " +
                                    "LEFT JOIN EmpEmail AS EE ON (E.Id = EE.EmployeeId AND EE.[Default] = true))                " +
                                    "LEFT JOIN EmpEmail AS EE1 ON (E.Id = EE1.EmployeeId AND EE1.ReceivesPayslips = true))      " +
                                    "LEFT JOIN EmpPhone AS EP ON (E.Id = EP.EmployeeId AND EP.[Default] = true))                " +
                                    "LEFT JOIN (SELECT EP1.Id, EP1.EmployeeId, EP1.Phone, EP1.Description FROM  EmpPhone AS EP1 WHERE                      " +
                                    "(EP1.EmployeeId IN(                                                                                                                                       " +
                                    "SELECT EmployeeId FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)=1 ORDER BY EmployeeId)            " +
                                    "OR EP1.Id IN (                                                                                                                                     " +
                                    "SELECT FIRST(Id)  FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)>1 ORDER BY EmployeeId))           " +
                                    "AND [Default] = false) AS Tel2                                                                                                             " +
                                    "ON E.Id = Tel2.EmployeeId)                                                                                                              " +
                                    "LEFT JOIN      (SELECT   D1.Id,         " +
                                    "IIF(D6.Name is null, '', D6.Name + '\\') + IIF(D5.Name is null, '', D5.Name  + '\\') +              " +
                                    "IIF(D4.Name is null, '', D4.Name +  '\\') + IIF(D3.Name is null, '', D3.Name +  '\\') +             " +
                                    "IIF(D2.Name is null, '', D2.Name +  '\\') + IIF(D1.Name is null, '', D1.Name) AS [Name]             " +
                                    "FROM            (               (               (               (               (               (               Department AS D1           )                           " +
                                    "LEFT JOIN Department AS D2 on D2.Id = D1.ParentId           )                                                           " +
                                    "LEFT JOIN Department AS D3 on D3.Id = D2.ParentId           )                                                           " +
                                    "LEFT JOIN Department AS D4 on D4.Id = D3.ParentId           )                                                           " +
                                    "LEFT JOIN Department AS D5 on D5.Id = D4.ParentId           )                                                           " +
                                    "LEFT JOIN Department AS D6 on D6.Id = D5.ParentId           )                                                           " +
                                    ") AS D                                                   ON ED.DepartmentId = D.Id)                                 " +
                                    "LEFT JOIN                         (SELECT   L1.Id,                   " +
                                    "IIF(L6.Name is null, '', L6.Name + '\\') + IIF(L5.Name is null, '', L5.Name  + '\\') +                    " +
                                    "IIF(L4.Name is null, '', L4.Name +  '\\') + IIF(L3.Name is null, '', L3.Name +  '\\') +                   " +
                                    "IIF(L2.Name is null, '', L2.Name +  '\\') + IIF(L1.Name is null, '', L1.Name) AS [Name]            " +
                                    "FROM                        (                           (                           (                           (                           (                           (                           Location AS L1              )                           " +
                                    "LEFT JOIN Location AS L2 on L2.Id = L1.ParentId             )                                                           " +
                                    "LEFT JOIN Location AS L3 on L3.Id = L2.ParentId             )                                                           " +
                                    "LEFT JOIN Location AS L4 on L4.Id = L3.ParentId             )                                                           " +
                                    "LEFT JOIN Location AS L5 on L5.Id = L4.ParentId             )                                                           " +
                                    "LEFT JOIN Location AS L6 on L6.Id = L5.ParentId             )                                                           " +
                                    ") AS L                                                   ON E.LocationId = L.Id)                                  " +
                                    "WHERE (E.EmployeeNo = :pEmpNo OR :pEmpNo = \"\")\t                                               " +
                                    "AND ((:pTerm = 1 AND E.TerminateDate >= :pFromDate) OR E.TerminateDate IS NULL)            " +
                                    "ORDER BY E.EmployeeNo) AS EView                                                                        " +
                                    "WHERE (EView.RowNum  > CINT((:pPage-1)*:pPageSize)                                                 " +
                                    "AND EView.RowNum <= CINT(:pPage*:pPageSize))                                             ";

        /// <summary>
        /// Paged employee view that also returns the tax declaration flags from Todays_taxTables
        /// and the ClaimsFamilyTaxBenefit and TFNDeclarationDate columns. The tax table is an INNER
        /// JOIN on TaxKey, so an employee with no matching tax key is left out. An empty pEmpNo
        /// matches every employee; any other value matches one EmployeeNo. With pTerm = 1,
        /// employees terminated on or after pFromDate are kept alongside those with no
        /// TerminateDate; any other pTerm keeps only unterminated employees. The pay rate key is
        /// returned as DefaultPayRateKey, where AccSqlWeLveBalEmpView names it DefaultPayRate. The
        /// embedded \r\n breaks are plain whitespace to the parser.
        /// </summary>
        public const string AccSqlEmpView = "SELECT  * FROM (                                                        \r\n" +
                                            "            SELECT (SELECT COUNT(*) FROM Employee emp WHERE E.Id>=emp.Id            \r\n" +
                                            "                and (emp.EmployeeNo = :pEmpNo OR :pEmpNo = '')  \r\n " +
                                            "               AND ((:pTerm = 1 AND emp.TerminateDate >= :pFromDate) OR emp.TerminateDate IS NULL)             \r\n" +
                                            "                ) AS RowNum,           \r\n" +
                                            "               E.Id,                                                                \r\n" +
                                            "               E.EmployeeNo,                                                        \r\n" +
                                            "               E.LastName,           \r\n" +
                                            "               E.FirstName,          \r\n" +
                                            "               E.SecondName,         \r\n" +
                                            "               E.Title,              \r\n" +
                                            "               E.JobTitle,           \r\n" +
                                            "               E.KnownAs,           \r\n" +
                                            "               E.HomeAddress,        \r\n" +
                                            "               E.HomeCity,           \r\n" +
                                            "               E.HomeState,          \r\n" +
                                            "               E.HomePostcode,       \r\n" +
                                            "               E.HomeCountry,        \r\n" +
                                            "\r\n               E.PostalAddress,      \r\n" +
                                            "               E.PostalCity,         \r\n" +
                                            "               E.PostalState,        \r\n" +
                                            "               E.PostalPostcode,    \r\n" +
                                            "               E.PostalCountry,\t \r\n" +
                                            "\r\n" +
                                            "               E.Birthday,          \r\n" +
                                            "                E.Gender,           \r\n" +
                                            "                E.MaritalStatus,    \r\n" +
                                            "\r\n                L.Name AS [Location],   \r\n" +
                                            "                P.Description AS [PayPeriod],   \r\n" +
                                            "                IIF (E.EmploymentCategory = 0, 'FullTime', IIF(E.EmploymentCategory = 1, 'PartTime', IIF (E.EmploymentCategory = 2, 'Casual'))) AS [EmploymentCategory],    \r\n" +
                                            "                E.EmploymentDate,       \r\n" +
                                            "               E.AwardDate,             \r\n" +
                                            "               E.TerminateDate,         \r\n" +
                                            "               E.TerminateReason,       \r\n" +
                                            "               E.AwardKey, \t         \r\n" +
                                            "               E.Salaried,              \r\n" +
                                            "               E.TaxKey,                \r\n" +
                                            "               E.SecondaryTaxKey,       \r\n" +
                                            "               E.TertiaryTaxKey,        \r\n" +
                                            "               E.ForthTaxKey,           \r\n" +
                                            "               E.FifthTaxKey,           \r\n" +
                                            "               E.TaxAdjustment,         \r\n" +
                                            "               E.TaxFileNo,             \r\n" +
                                            "               E.CanProvideTFNToSuperFund,      \r\n" +
                                            "               E.NonAustralianResident,         \r\n" +
                                            "               E.TimeCardNo,                    \r\n" +
                                            "               E.GLCode,                        \r\n" +
                                            "               E.SecurityPassNo,                \r\n" +
                                            "               E.UserPassword,                  \r\n" +
                                            "               tt.IncludesTaxFreeThreshold,\r\n" +
                                            "               tt.IncludesHELPDebt,\r\n" +
                                            "               tt.IncludesSFSSDebt,\r\n" +
                                            "               e.ClaimsFamilyTaxBenefit,\r\n" +
"tt.FlatRateThreshold,\r\n" +
"E.TFNDeclarationDate,\r\n" +
                                            "               E.Notes,                         \r\n" +
                                            "               E.NormalDayHours,                \r\n" +
                                            "               E.NormalDayHoursUseAward,        \r\n" +
            "               E.StandardPayHours * 24 AS StandardPayHours,              \r\n" +
                                            "               IIF(E.IsStandardPays>0, true, false) AS [IsStandardPays],                \r\n" +
                                            "               EE.EmailAddress AS [DefaultEmail],                   \r\n" +
                                            "               EE1.EmailAddress AS [DefaultEmailUsedForPayslips],   \r\n" +
                                            "\r\n" +
                                            "               EP.Phone AS [Telephone1],                            \r\n" +
                                            "               EP.Description AS [Telephone1Description],           \r\n" +
                                            "               Tel2.Phone AS [Telephone2],                           \r\n" +
                                            "               Tel2.Description AS [Telephone2Description],         \r\n" +
                                            "               ED.PayRateKey AS [DefaultPayRateKey],                \r\n" +
                                            "               (select amount from Todays_Payrates where payratekey = ED.PayRateKey) AS [DefaultPayRateAmount],                \r\n" +
                                            "               D.Name AS [DefaultDepartment] \t\t\t             \r\n" +
                                            "\r\n" +
                                            "            FROM ((((((((((Employee AS E  )        \r\n" +
                                            "               INNER JOIN Todays_taxTables as tt on tt.taxkey = E.TaxKey )                                                \r\n" +
                                            "               LEFT JOIN PayPeriod AS P ON E.PayPeriodId = P.Id)                                        \r\n" +
                                            "               LEFT JOIN EmpDepart AS ED ON (E.Id = ED.EmployeeId AND ED.DefaultDepartment = true))     \r\n" +
                                            "               LEFT JOIN EmpEmail AS EE ON (E.Id = EE.EmployeeId AND EE.[Default] = true))              \r\n" +
                                            "               LEFT JOIN EmpEmail AS EE1 ON (E.Id = EE1.EmployeeId AND EE1.ReceivesPayslips = true))    \r\n" +
                                            "               LEFT JOIN EmpPhone AS EP ON (E.Id = EP.EmployeeId AND EP.[Default] = true))              \r\n" +
                                            "               LEFT JOIN (SELECT EP1.Id, EP1.EmployeeId, EP1.Phone, EP1.Description FROM  EmpPhone AS EP1 WHERE                \r\n" +
                                            "                   (EP1.EmployeeId IN(                                                                                                                             \r\n" +
                                            "                       SELECT EmployeeId FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)=1 ORDER BY EmployeeId)      \r\n" +
                                            "                   OR EP1.Id IN (                                                                                                                           \r\n" +
                                            "                       SELECT FIRST(Id)  FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)>1 ORDER BY EmployeeId))     \r\n" +
                                            "                   AND [Default] = false) AS Tel2                                                                                                       \r\n" +
                                            "                   ON E.Id = Tel2.EmployeeId)                                                                                                           \r\n" +
                                            "\r\n                LEFT JOIN  \r\n" +
                                            "                 (SELECT   D1.Id,  \r\n" +
                                            "                   IIF(D6.Name is null, '', D6.Name + '\\') + IIF(D5.Name is null, '', D5.Name  + '\\') +       \r\n" +
                                            "                    IIF(D4.Name is null, '', D4.Name +  '\\') + IIF(D3.Name is null, '', D3.Name +  '\\') +      \r\n" +
                                            "                    IIF(D2.Name is null, '', D2.Name +  '\\') + IIF(D1.Name is null, '', D1.Name) AS [Name]      \r\n" +
                                            "                    FROM     \r\n" +
                                            "                    (        \r\n" +
                                            "                    (        \r\n" +
                                            "                    (        \r\n" +
                                            "                   (        \r\n" +
                                            "                    (        \r\n" +
                                            "                    (        \r\n" +
                                            "                    Department AS D1    \r\n" +
                                            "                    )                    \r\n" +
                                            "                    LEFT JOIN Department AS D2 on D2.Id = D1.ParentId    \r\n" +
                                            "                    )                                                    \r\n" +
                                            "                    LEFT JOIN Department AS D3 on D3.Id = D2.ParentId    \r\n" +
                                            "                    )                                                    \r\n" +
                                            "                    LEFT JOIN Department AS D4 on D4.Id = D3.ParentId    \r\n" +
                                            "                    )                                                    \r\n" +
                                            "                    LEFT JOIN Department AS D5 on D5.Id = D4.ParentId    \r\n" +
                                            "                    )                                                    \r\n" +
                                            "                    LEFT JOIN Department AS D6 on D6.Id = D5.ParentId    \r\n" +
                                            "                    )                                                    \r\n" +
                                            "                    ) AS D                                               \r\n" +
                                            "                 ON ED.DepartmentId = D.Id)                              \r\n" +
                                            "\r\n                LEFT JOIN                    \r\n" +
                                            "                  (SELECT   L1.Id,           \r\n" +
                                            "                     IIF(L6.Name is null, '', L6.Name + '\\') + IIF(L5.Name is null, '', L5.Name  + '\\') +            \r\n" +
                                            "                     IIF(L4.Name is null, '', L4.Name +  '\\') + IIF(L3.Name is null, '', L3.Name +  '\\') +           \r\n" +
                                            "                     IIF(L2.Name is null, '', L2.Name +  '\\') + IIF(L1.Name is null, '', L1.Name) AS [Name]    \r\n" +
                                            "                     FROM                \r\n" +
                                            "                     (                   \r\n" +
                                            "                     (                   \r\n" +
                                            "                     (                   \r\n" +
                                            "                     (                   \r\n" +
                                            "                     (                   \r\n" +
                                            "                     (                   \r\n" +
                                            "                     Location AS L1      \r\n" +
                                            "                     )                   \r\n" +
                                            "                     LEFT JOIN Location AS L2 on L2.Id = L1.ParentId     \r\n" +
                                            "                     )                                                   \r\n" +
                                            "                     LEFT JOIN Location AS L3 on L3.Id = L2.ParentId     \r\n" +
                                            "                     )                                                   \r\n" +
                                            "                     LEFT JOIN Location AS L4 on L4.Id = L3.ParentId     \r\n" +
                                            "                     )                                                   \r\n" +
                                            "                     LEFT JOIN Location AS L5 on L5.Id = L4.ParentId     \r\n" +
                                            "                     )                                                   \r\n" +
                                            "                     LEFT JOIN Location AS L6 on L6.Id = L5.ParentId     \r\n" +
                                            "                     )                                                   \r\n" +
                                            "                     ) AS L                                              \r\n" +
                                            "                  ON E.LocationId = L.Id)                                \r\n" +
                                            "\r\n" +
                                            "               WHERE (E.EmployeeNo = :pEmpNo OR :pEmpNo = '')\r\n" +
                                            "                   AND ((:pTerm = 1 AND E.TerminateDate >= :pFromDate) OR E.TerminateDate IS NULL)          \r\n" +
                                            "                                                                             \r\n" +
                                            "               ORDER BY E.EmployeeNo) AS EView                                                                      \r\n" +
                                            "               WHERE (EView.RowNum  > CINT((:pPage-1)*:pPageSize)                                           \r\n" +
                                            "                   AND EView.RowNum <= CINT(:pPage*:pPageSize))  ";

        /// <summary>
        /// Paged employee view that joins Department and Location directly, so their names come
        /// back without the parent path. The employee-number test compares pEmpNo with a single
        /// backslash, because the C# literal '\\' becomes '\' in the SQL. The all-employees case
        /// therefore needs that value here, not an empty string. The tax flags and declaration
        /// columns come from the INNER JOIN to Todays_TaxTables on TaxKey. EmpPosition is a LEFT
        /// JOIN on EmployeeId, so an employee with several position rows appears once per position
        /// row.
        /// </summary>
        public const string AccSqlEmpDetailsViewESS =
            "SELECT  * FROM (\r\n" +
            "            SELECT (SELECT COUNT(*) FROM Employee emp WHERE E.Id>=emp.Id          \r\n" +
                                            "                and (emp.EmployeeNo = :pEmpNo OR :pEmpNo = '\\') \r\n" +
                                            "                AND ((:pTerm = 1 AND emp.TerminateDate >= :pFromDate) OR emp.TerminateDate IS NULL)         \r\n" +
                                            "                ) AS RowNum,          \r\n" +
                                            "               E.Id,                                                              \r\n" +
                                            "               E.EmployeeNo,                                                      \r\n" +
                                            "               E.LastName,         \r\n" +
                                            "               E.FirstName,        \r\n" +
                                            "               E.SecondName,        \r\n" +
                                            "               E.Title,             \r\n" +
                                            "               E.JobTitle,          \r\n" +
                                            "               E.KnownAs,          \r\n" +
                                            "               E.HomeAddress,       \r\n" +
                                            "               E.HomeCity,         \r\n" +
                                            "               E.HomeState,        \r\n" +
                                            "               E.HomePostcode,      \r\n" +
                                            "               E.HomeCountry,       \r\n" +
                                            "\r\n               E.PostalAddress,     \r\n" +
                                            "               E.PostalCity,        \r\n" +
                                            "               E.PostalState,       \r\n" +
                                            "               E.PostalPostcode,  \r\n" +
                                            "               E.PostalCountry,\t\r\n" +
                                            "\r\n" +
                                            "               E.Birthday,         \r\n" +
                                            "                E.Gender,          \r\n" +
                                            "                E.MaritalStatus,   \r\n" +
            "\r\n                L.Name AS [Location],  \r\n" +
            "                P.Description AS [PayPeriod],  \r\n" +
            "                IIF (E.EmploymentCategory = 0, 'FullTime', IIF(E.EmploymentCategory = 1, 'PartTime', IIF (E.EmploymentCategory = 2, 'Casual'))) AS [EmploymentCategory],   \r\n" +
            "                E.EmploymentDate,      \r\n" +
            "               E.AwardDate,            \r\n" +
            "               E.TerminateDate,        \r\n" +
            "               E.TerminateReason,      \r\n" +
            "               E.AwardKey, \t        \r\n" +
            "               E.Salaried,             \r\n" +
            "               E.TaxKey,              \r\n" +
            "               E.SecondaryTaxKey,     \r\n" +
            "               E.TertiaryTaxKey,       \r\n" +
            "               E.ForthTaxKey,         \r\n" +
            "               E.FifthTaxKey,         \r\n" +
            "               E.TaxAdjustment,        \r\n" +
            "               E.TaxFileNo,            \r\n" +
            "               E.CanProvideTFNToSuperFund,    \r\n" +
            "               E.NonAustralianResident,        \r\n" +
            "               E.TimeCardNo,                   \r\n" +
            "               E.GLCode,                       \r\n" +
            "               E.SecurityPassNo,              \r\n" +
            "               E.UserPassword,                 \r\n" +
            "               E.Notes,                       \r\n" +
            "               E.NormalDayHours,              \r\n" +
            "               E.NormalDayHoursUseAward,       \r\n" +
            "               E.StandardPayHours * 24 AS StandardPayHours,             \r\n" +
            "               IIF(E.IsStandardPays>0, true, false) AS [IsStandardPays],              \r\n" +
            "               EE.EmailAddress AS [DefaultEmail],                  \r\n" +
            "               EE1.EmailAddress AS [DefaultEmailUsedForPayslips],  \r\n" +
            "\r\n               EP.Phone AS [Telephone1],                          \r\n" +
            "               EP.Description AS [Telephone1Description],          \r\n" +
            "               Tel2.Phone AS [Telephone2],                          \r\n" +
            "               Tel2.Description AS [Telephone2Description],        \r\n" +
            "               ED.PayRateKey AS [DefaultPayRateKey],               \r\n" +
            "               (select amount from Todays_Payrates where payratekey = ED.PayRateKey) AS [DefaultPayRateAmount],              \r\n" +
            "\t           D.Name AS [DefaultDepartment],\r\n" +
            "               E.ClaimsFamilyTaxBenefit,\t\t\t   \r\n\t\t\t   E.TFNDeclarationDate,\r\n\t\t\t   TT.IncludesTaxFreeThreshold,\r\n               TT.IncludesHELPDebt,\r\n               TT.IncludesSFSSDebt,\r\n               TT.FlatRateThreshold\r\n\r\n" +
            "\t           FROM (((((((((((Employee AS E   LEFT JOIN EmpPosition AS EPo ON E.Id = EPo.EmployeeId)  \r\n " +
            "              INNER JOIN Todays_TaxTables as [TT] ON E.TaxKey = TT.TaxKey)\r\n\t           LEFT JOIN [Position] AS Pos ON EPo.PositionId = Pos.Id)                                                           \r\n" +
            "               LEFT JOIN PayPeriod AS P ON E.PayPeriodId = P.Id)                                       \r\n" +
            "               LEFT JOIN EmpDepart AS ED ON (E.Id = ED.EmployeeId AND ED.DefaultDepartment = true))    \r\n" +
            "               LEFT JOIN EmpEmail AS EE ON (E.Id = EE.EmployeeId AND EE.[Default] = true))             \r\n" +
            "               LEFT JOIN EmpEmail AS EE1 ON (E.Id = EE1.EmployeeId AND EE1.ReceivesPayslips = true))   \r\n" +
            "               LEFT JOIN EmpPhone AS EP ON (E.Id = EP.EmployeeId AND EP.[Default] = true))             \r\n" +
            "               LEFT JOIN (SELECT EP1.Id, EP1.EmployeeId, EP1.Phone, EP1.Description FROM  EmpPhone AS EP1 WHERE              \r\n" +
            "                   (EP1.EmployeeId IN(                                                                                                                            \r\n" +
            "                       SELECT EmployeeId FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)=1 ORDER BY EmployeeId)    \r\n" +
            "                   OR EP1.Id IN (                                                                                                                          \r\n" +
            "                       SELECT FIRST(Id)  FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)>1 ORDER BY EmployeeId))    \r\n" +
            "                   AND [Default] = false) AS Tel2                                                                                                     \r\n" +
            "                   ON E.Id = Tel2.EmployeeId)                                                                                                          \r\n" +
            "\r\n\t           LEFT JOIN Department AS D ON ED.DepartmentId = D.Id)\r\n\t           LEFT JOIN Location AS L ON E.LocationId = L.Id) \r\n" +
            "\r\n               WHERE (E.EmployeeNo = :pEmpNo OR :pEmpNo = '\\')\t\r\n" +
            "                   AND ((:pTerm = 1 AND E.TerminateDate >= :pFromDate) OR E.TerminateDate IS NULL) \r\n" +
            "               ORDER BY E.EmployeeNo) AS EView \r\n" +
            "               WHERE (EView.RowNum  > CINT((:pPage-1)*:pPageSize) \r\n" +
            "                   AND EView.RowNum <= CINT(:pPage*:pPageSize)) ";

        /// <summary>
        /// Lists bank allocation rows with the owning employee number. PayMethod codes 0 to 3 are
        /// returned as the labels Cash, Cheque, Bank and Building Society. The INNER JOIN to
        /// Employee drops allocation rows with no Employee row. The LEFT JOIN to Bank keeps rows
        /// whose BankId has no match, leaving Bank null. The statement has no WHERE or ORDER BY and
        /// ends with a space, so a clause can be appended directly without running into the closing
        /// parenthesis.
        /// </summary>
        public const string AccSqlEmpBankView =
            "SELECT    EB.Id,    EB.EmployeeId  AS [EmployeeId],    E.EmployeeNo," +
            "    IIF (EB.PayMethod = 0, 'Cash', IIF(EB.PayMethod = 1, 'Cheque', IIF (EB.PayMethod = 2, 'Bank', IIF (EB.PayMethod = 3, 'Building Society')))) AS [PayMethod],    EB.Sequence AS Sequence,    B.Name AS Bank,    EB.BSB,    EB.AccountNo,    EB.AccountSuffix,    EB.AccountName,    EB.Amount, " +
            "    EB.[Default] AS [Default] FROM ((EmpBank AS EB INNER JOIN Employee AS E ON E.Id = EB.EmployeeId) LEFT JOIN Bank AS B ON EB.BankId = B.Id) ";

        /// <summary>
        /// Lists super contribution rows per employee with the fund name. ContributionType codes 0
        /// to 4 are turned into readable labels, running from Superannuation Guarantee to Directed
        /// Payment. Contribution and PercentFlag are returned as stored, with no arithmetic
        /// applied. The INNER JOIN means each row needs an Employee, while a fund with no match
        /// only leaves SuperFund null. As in the bank view, the trailing space lets a WHERE clause
        /// be appended.
        /// </summary>
        public const string AccSqlEmpSuperView =
                            "SELECT                ES.Id,             " +
                            "ES.EmployeeId  AS [EmployeeId],     SF.FundName AS [SuperFund],    E.EmployeeNo,      ES.MembershipNo,    ES.Contribution,       ES.PercentFlag,        " +
                            "IIF (ES.ContributionType = 0, 'Superannuation Guarantee',      " +
                            "IIF(ES.ContributionType = 1, 'Additional Employer',            " +
                            "IIF (ES.ContributionType = 2, 'Additional Employee',            " +
                            "IIF (ES.ContributionType = 3, 'Salary Sacrifice',             " +
                            "IIF(ES.ContributionType = 4, 'Directed Payment'))))) AS [ContributionType],     " +
                            "ES.IncludeAsRESC,                  ES.JoinDate,                       ES.OutDate,                        " +
                            "ES.ContributionTypeAdditional   FROM ((EmpSuper AS ES                  " +
                            "INNER JOIN Employee AS E ON E.Id = ES.EmployeeId)     LEFT JOIN SuperFund AS SF ON ES.SuperFundId = SF.Id)  ";

        /// <summary>
        /// Lists allowance rows for one financial year. {0} and {1} must be replaced with year
        /// numbers first. The subquery builds DateSerial({0}, month of EndOfTaxYear, day of
        /// EndOfTaxYear) from the company row. If that date is today or later, rows for year {0}
        /// are kept; otherwise rows for year {1} are kept. For example, with the tax year ending in
        /// month six and today in month eight of year {0}, the date has passed, so {1} is used. A
        /// scalar subquery must yield a single row, so Company needs exactly one record. The WHERE
        /// test on EGC.FinancialYear also drops allowances with no EmpGpCert row.
        /// </summary>
        public const string AccSqlEmpAllowView =
            "SELECT                   EGCA.Id,             " +
            "EGCA.EmployeeId ,      E.EmployeeNo,         EGC.FinancialYear \tAS [EmpGpCert],\t      " +
            "EGCA.AllowanceKey,                        AA.AccruedToDate AS [AllowanceAccrual],   D.Name AS [Department],                   " +
            "EGCA.Active,                              EGCA.OnGroupCert,                         " +
            "IIF(EGCA.ShowOnGpCertAs = 0, 'Allowance', IIF(EGCA.ShowOnGpCertAs = 1, 'Deduction',       IIF(EGCA.ShowOnGpCertAs = 2, 'Workplace Giving'))) AS [ShowOnGpCertAs],           " +
            "EGCA.PayAlways,                   EGCA.AccruedAmount,               EGCA.AverageCalcOn,               EGCA.Amount,                      EGCA.OverrideDefault,             EGCA.ExcludeIncome              " +
            "FROM ((((EmpGpCertAllow EGCA           INNER JOIN Employee AS E ON EGCA.EmployeeId = E.Id)                        " +
            "LEFT JOIN EmpGpCert AS EGC ON EGCA.EmpGpCertId = EGC.Id)                   LEFT JOIN AllowanceAccruals AS AA ON EGCA.AllowanceAccrualId = AA.Id)      LEFT JOIN Department AS D ON EGCA.DepartmentId = D.Id)                  " +
            "WHERE EGC.FinancialYear = (select iif(DateSerial({0} ,  DatePart('m', EndOfTaxYear), DatePart('d', EndOfTaxYear)) >= Date(), {0}, {1}) from company) ";
                            
        /// <summary>
        /// Summarises leave per employee and leave type, excluding type 2. Each balance is
        /// sum(Accrued + Adjustment - Taken - Surrendered) times 24, giving hours. For example,
        /// 0.5, 0.125, 0.25 and 0 give 0.375 * 24 = 9 hours. HoursPerDay takes the award's
        /// NormalDayHours when NormalDayHoursUseAward is true, otherwise the employee's, also times
        /// 24. So 9 hours at 7.5 hours per day is 1.2 days, and a zero HoursPerDay gives 0 days.
        /// The awh subquery pre-sums rates per award leave. Types other than 1, 3 and 4 are
        /// UserDefinedLeave when that sum is positive or make-up hours apply, otherwise OtherLeave.
        /// </summary>
        public const string AccSqlEmpLeaveView =
            "SELECT \r\n" +
            "\t                            MAX(EL.Id) AS Id, \r\n" +
            "\t                            EL.EmployeeId,\r\n" +
            "\t                            E.EmployeeNo,  \r\n" +
            "\t                            EL.LeaveTypeId,\r\n" +
            "\t                            IIF(LT.id = 1, 'AnnualLeave', IIF(LT.id = 3, 'SickLeave', IIF(LT.id = 4, 'LongServiceLeave', \r\n" +
            "\t\t                        IIF(sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave, 'UserDefinedLeave', 'OtherLeave')))) AS LeaveType, \r\n" +
            "\t                            IIF(LT.id > 4, LT.Type, '') AS LeaveCode,\t\r\n" +
            "\t                            IIF(IsNull(E.TerminateDate), 0, 1) AS Terminated, \r\n" +
            "\t                            E.TerminateDate AS TerminationDate,      \r\n" +
            "                                sum((EL.Accrued) + (EL.Adjustment) - (EL.Taken + EL.Surrendered)) * 24 AS PostEntHours, \r\n" +
            "\t                            IIF(E.NormalDayHoursUseAward = true, TA.NormalDayHours * 24, E.NormalDayHours * 24) AS HoursPerDay, \r\n" +
            "\t\t                        sum((EL.Accrued) + (EL.Adjustment) - (EL.Taken + EL.Surrendered)) * 24 as CurrentAccrualHours,\t\t                            \r\n" +
            "\t                            iif(HoursPerDay > 0, CurrentAccrualHours / HoursPerDay, 0 ) as CurrentAccrualDays,\t\t                            \r\n" +
            "\t                            max(EL.fromDate) AS PostEntDate, \t                            \r\n" +
            "\t                            IIF(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) AS PostEntDays, \t                        \t                            \r\n" +
            "\t                            0 AS YTDLoading, \r\n" +
            "\t                            max(fromDate) as EntitlementDate, \t                        \r\n" +
            "\t                            max(EL.fromDate) AS PostProDate,  \r\n" +
            "\t                            sum(EL.Accrued) * 24 as PostProHours,\r\n" +
            "\t                            0 AS PostProDays,  \r\n" +
            "\t                            Date() AS CurrentAccrualDate,  \r\n" +
            "\t                            sum(EL.Adjustment) * 24 AS PreEntHours,  \r\n" +
            "\t                            0 AS PreEntDays,  \r\n" +
            "\t                            MAX(EL.fromDate) AS TakenDate,  \r\n" +
            "\t                            Sum(EL.Taken * 24) AS TakenHours,  \r\n" +
            "\t                            false AS SuspendEnt,  \r\n" +
            "\t                            false AS FirstEntPeriod,  \r\n" +
            "\t                            Sum(EL.Surrendered * 24) AS Pre78EntHours, \r\n" +
            "\t                            0 AS Pre78EntDays,  \r\n" +
            "\t                            false AS [Grant],  \t\r\n" +
            "\t                            0 AS DaysPerWeek\t\r\n" +
            "                            FROM  ((((EmpLeave AS EL\r\n" +
            "\t                            INNER JOIN Employee AS E ON E.id = EL.employeeid )  \r\n" +
            "\t                            INNER JOIN todays_awards AS TA ON TA.awardkey = E.awardkey)\r\n" +
            "\t                            INNER JOIN LeaveType AS LT ON LT.id = EL.leavetypeid)\r\n" +
            "\t                            INNER JOIN awardleave AS AWL ON AWL.AwardId = TA.Id and AWL.LeavetypeId = LT.Id)\r\n" +
            "\t                            LEFT JOIN (select awardleaveid, sum(awardleavehours.rate) as rate from awardleavehours group by awardleaveid) AS awh on awh.awardleaveid = AWL.id\r\n" +
            "                            WHERE LT.Id <> 2\r\n" +
            "                            GROUP BY E.id, EL.EmployeeId, E.EmployeeNo, EL.LeaveTypeId, LT.Type, TerminateDate, LT.Id,\r\n" +
            "\t                            E.NormalDayHoursUseAward, TA.NormalDayHours, E.NormalDayHours,awh.rate, awl.MakeUpHoursAddToThisLeave";

        /// <summary>
        /// Returns full detail rows for the employees whose Ids are listed in {0}. {0} must be
        /// replaced with a comma-separated list of numeric ids, because an empty replacement leaves
        /// IN (), which does not parse. Phones are picked by description: Telephone1 is the row
        /// described 'Home' and Telephone2 the row described 'Mobile'. DefaultPayRateKey here holds
        /// the pay rate's description from Todays_Payrates. A null MaritalStatus becomes 'Unknown'
        /// and an empty one becomes 'UnKnown', so comparisons need to allow for both spellings.
        /// Department and location are direct names, not paths, and no termination filter is
        /// applied.
        /// </summary>
        public const string AccSqlEmpChangeSinceViewESS =
            " select  \r\n" +
            "               E.Id,                                                               \r\n" +
            "               E.EmployeeNo,                                                       \r\n" +
            "               E.LastName,          \r\n" +
            "               E.FirstName,         \r\n" +
            "               E.SecondName,        \r\n" +
            "               E.Title,             \r\n" +
            "               E.JobTitle,          \r\n" +
            "               E.KnownAs,          \r\n" +
            "               E.HomeAddress,       \r\n" +
            "               E.HomeCity,          \r\n" +
            "               E.HomeState,         \r\n" +
            "               E.HomePostcode,      \r\n" +
            "               E.HomeCountry,       \r\n" +
            "\r\n               E.PostalAddress,     \r\n" +
            "               E.PostalCity,        \r\n" +
            "               E.PostalState,       \r\n" +
            "               E.PostalPostcode,   \r\n" +
            "               E.PostalCountry,\t\r\n" +
            "\r\n" +
            "               E.Birthday,         \r\n" +
            "                E.Gender,          \r\n" +
            "               IIF (IsNull(E.MaritalStatus), 'Unknown', IIF (E.MaritalStatus = '', 'UnKnown', E.MaritalStatus)) AS [MaritalStatus],                                                       \r\n" +
            "\r\n                L.Name AS [Location],  \r\n" +
            "                P.Description AS [PayPeriod],  \r\n" +
            "                IIF (E.EmploymentCategory = 0, 'FullTime', IIF(E.EmploymentCategory = 1, 'PartTime', IIF (E.EmploymentCategory = 2, 'Casual'))) AS [EmploymentCategory],   \r\n" +
            "                E.EmploymentDate,      \r\n" +
            "               E.AwardDate,            \r\n" +
            "               E.TerminateDate,        \r\n" +
            "               E.TerminateReason,      \r\n" +
            "               E.AwardKey, \t        \r\n" +
            "               E.Salaried,             \r\n" +
            "               E.TaxKey,               \r\n" +
            "               E.SecondaryTaxKey,      \r\n" +
            "               E.TertiaryTaxKey,       \r\n" +
            "               E.ForthTaxKey,          \r\n" +
            "               E.FifthTaxKey,          \r\n" +
            "               E.TaxAdjustment,        \r\n" +
            "               E.TaxFileNo,            \r\n" +
            "               E.CanProvideTFNToSuperFund,     \r\n" +
            "               E.NonAustralianResident,        \r\n" +
            "               E.TimeCardNo,                   \r\n" +
            "               E.GLCode,                       \r\n" +
            "               E.SecurityPassNo,               \r\n" +
            "               E.UserPassword,                 \r\n" +
            "               E.Notes,                        \r\n" +
            "               E.NormalDayHours,               \r\n" +
            "               E.NormalDayHoursUseAward,       \r\n" +
            "               E.StandardPayHours * 24 AS StandardPayHours,             \r\n" +
            "               IIF(E.IsStandardPays>0, true, false) AS [IsStandardPays],               \r\n" +
            "               EE.EmailAddress AS [DefaultEmail],                  \r\n" +
            "               EE1.EmailAddress AS [DefaultEmailUsedForPayslips],  \r\n" +
            "\r\n               EP.Phone AS [Telephone1],                           \r\n" +
            "               EP.Description AS [Telephone1Description],          \r\n" +
            "               Tel2.Phone AS [Telephone2],                          \r\n" +
            "               Tel2.Description AS [Telephone2Description],        \r\n" +
            "               PR.Description AS [DefaultPayRateKey],               \r\n" +
            "               (select amount from Todays_Payrates where payratekey = ED.PayRateKey) AS [DefaultPayRateAmount],               \r\n" +
            "               D.Name AS [DefaultDepartment],\r\n                           E.ClaimsFamilyTaxBenefit,\t\t\t   \r\n\t\t\t               E.TFNDeclarationDate,\r\n\t\t\t               TT.IncludesTaxFreeThreshold,\r\n                           TT.IncludesHELPDebt,\r\n                           TT.IncludesSFSSDebt,\r\n                           TT.FlatRateThreshold\r\n\r\n" +
            "\t                       FROM ((((((((((((Employee AS E   LEFT JOIN EmpPosition AS EPo ON E.Id = EPo.EmployeeId)  \r\n" +
            "                           INNER JOIN Todays_TaxTables as [TT] ON E.TaxKey = TT.TaxKey)\r\n\t                       LEFT JOIN [Position] AS Pos ON EPo.PositionId = Pos.Id)                                                           \r\n" +
            "               left JOIN PayPeriod AS P ON E.PayPeriodId = P.Id)                                       \r\n" +
            "               left JOIN EmpDepart AS ED ON (E.Id = ED.EmployeeId AND ED.DefaultDepartment = true))    \r\n" +
            "               left JOIN Todays_Payrates AS PR ON (PR.PayRateKey = ED.PayRateKey )) \r\n" +
            "               LEFT JOIN EmpEmail AS EE ON (E.Id = EE.EmployeeId AND EE.[Default] = true))             \r\n" +
            "               LEFT JOIN EmpEmail AS EE1 ON (E.Id = EE1.EmployeeId AND EE1.ReceivesPayslips = true))   \r\n" +
            "               LEFT JOIN EmpPhone AS EP ON (E.Id = EP.EmployeeId AND EP.description = 'Home'))             \r\n" +
            "               LEFT JOIN EmpPhone AS Tel2 ON (E.Id = Tel2.EmployeeId AND Tel2.description = 'Mobile'))             \r\n" +
            "                LEFT JOIN Department AS D ON ED.DepartmentId = D.Id)                             \r\n" +
            "                LEFT JOIN Location AS L ON E.LocationId = L.Id)                               \r\n" +
            "\r\n               WHERE (E.Id IN ({0}))\t                                        \r\n" +
            "                  \r\n" +
            "               ORDER BY E.EmployeeNo";

        /// <summary>
        /// Returns full detail rows for the Ids listed in {0}, using the same joins as the paged
        /// view. pTerm = 1 keeps every listed employee, terminated or not; any other value keeps
        /// only those with a null TerminateDate. Department and Location are full paths. Each
        /// derived table self-joins up to five ancestors through ParentId and puts each ancestor's
        /// name, followed by a backslash, in front of the child's name. A department 'Payroll'
        /// under 'Finance' under 'Head Office' therefore yields 'Head Office\Finance\Payroll'. An
        /// ancestor that is absent adds an empty string, and ancestors above the sixth level are
        /// not shown.
        /// </summary>
        public const string AccSqlEmpChangeSinceView =
            "   select E.Id,                                                                  E.EmployeeNo,                                                          E.LastName," +
            "             E.FirstName,            E.SecondName,           E.Title,                E.JobTitle,             E.HomeAddress,          E.HomeCity,             E.HomeState,            E.HomePostcode,         E.HomeCountry,          E.PostalAddress,        E.PostalCity,           E.PostalState,          E.PostalPostcode,      E.PostalCountry,\t   E.Birthday,             E.Gender,              E.MaritalStatus,       L.Name AS [Location],      P.Description AS [PayPeriod],      IIF (E.EmploymentCategory = 0, 'FullTime', IIF(E.EmploymentCategory = 1, 'PartTime', IIF (E.EmploymentCategory = 2, 'Casual'))) AS [EmploymentCategory],       E.EmploymentDate,         E.AwardDate,               E.TerminateDate,           E.TerminateReason,         E.AwardKey, \t           E.Salaried,                E.TaxKey,                  E.SecondaryTaxKey,         E.TertiaryTaxKey,          E.ForthTaxKey,             E.FifthTaxKey,             E.TaxAdjustment,           E.TaxFileNo,               E.CanProvideTFNToSuperFund,        E.NonAustralianResident,           E.TimeCardNo,                      E.GLCode,                          E.SecurityPassNo,                  E.UserPassword,                    E.Notes,                           E.NormalDayHours,                  E.NormalDayHoursUseAward,          E.StandardPayHours * 24 AS StandardPayHours,                IIF(E.IsStandardPays>0, true, false) AS [IsStandardPays],                  EE.EmailAddress AS [DefaultEmail],                     EE1.EmailAddress AS [DefaultEmailUsedForPayslips],     EP.Phone AS [Telephone1],                              EP.Description AS [Telephone1Description],             Tel2.Phone AS [Telephone2],                             Tel2.Description AS [Telephone2Description],           ED.PayRateKey AS [DefaultPayRateKey],                  (select amount from Todays_Payrates where payratekey = ED.PayRateKey) AS [DefaultPayRateAmount],                  D.Name AS [DefaultDepartment] \t\t\t            FROM (((((((((Employee AS E  )                                                                LEFT JOIN PayPeriod AS P ON E.PayPeriodId = P.Id)                                          LEFT JOIN EmpDepart AS ED ON (E.Id = ED.EmployeeId AND ED.DefaultDepartment = true))       LEFT JOIN EmpEmail AS EE ON (E.Id = EE.EmployeeId AND EE.[Default] = true))                LEFT JOIN EmpEmail AS EE1 ON (E.Id = EE1.EmployeeId AND EE1.ReceivesPayslips = true))      LEFT JOIN EmpPhone AS EP ON (E.Id = EP.EmployeeId AND EP.[Default] = true))                LEFT JOIN (SELECT EP1.Id, EP1.EmployeeId, EP1.Phone, EP1.Description FROM  EmpPhone AS EP1 WHERE                      (EP1.EmployeeId IN(                                                                                                                                       SELECT EmployeeId FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)=1 ORDER BY EmployeeId)            OR EP1.Id IN (                                                                                                                                     SELECT FIRST(Id)  FROM EmpPhone WHERE [Default] = false GROUP BY EmployeeId HAVING COUNT(EmployeeId)>1 ORDER BY EmployeeId))           AND [Default] = false) AS Tel2                                                                                                             ON E.Id = Tel2.EmployeeId)                                                                                                              LEFT JOIN      (SELECT   D1.Id,         IIF(D6.Name is null, '', D6.Name + '\\') + IIF(D5.Name is null, '', D5.Name  + '\\') +              IIF(D4.Name is null, '', D4.Name +  '\\') + IIF(D3.Name is null, '', D3.Name +  '\\') +             IIF(D2.Name is null, '', D2.Name +  '\\') + IIF(D1.Name is null, '', D1.Name) AS [Name]             FROM            (               (               (               (               (               (               Department AS D1           )                           LEFT JOIN Department AS D2 on D2.Id = D1.ParentId           )                                                           LEFT JOIN Department AS D3 on D3.Id = D2.ParentId           )                                                           LEFT JOIN Department AS D4 on D4.Id = D3.ParentId           )                                                           LEFT JOIN Department AS D5 on D5.Id = D4.ParentId           )                                                           LEFT JOIN Department AS D6 on D6.Id = D5.ParentId           )                                                           ) AS D                                                   ON ED.DepartmentId = D.Id)                                 LEFT JOIN                         (SELECT   L1.Id,                   IIF(L6.Name is null, '', L6.Name + '\\') + IIF(L5.Name is null, '', L5.Name  + '\\') +                    IIF(L4.Name is null, '', L4.Name +  '\\') + IIF(L3.Name is null, '', L3.Name +  '\\') +                   IIF(L2.Name is null, '', L2.Name +  '\\') + IIF(L1.Name is null, '', L1.Name) AS [Name]            FROM                        (                           (                           (                           (                           (                           (                           Location AS L1              )                           LEFT JOIN Location AS L2 on L2.Id = L1.ParentId             )                                                           LEFT JOIN Location AS L3 on L3.Id = L2.ParentId             )                                                           LEFT JOIN Location AS L4 on L4.Id = L3.ParentId             )                                                           LEFT JOIN Location AS L5 on L5.Id = L4.ParentId             )                                                           LEFT JOIN Location AS L6 on L6.Id = L5.ParentId             )                                                           ) AS L                                                   ON E.LocationId = L.Id)                                  WHERE (E.Id IN ({0}))\t                                               AND (((:pTerm = 1) AND (NOT E.TerminateDate IS NULL)) OR (E.TerminateDate IS NULL))            ORDER BY E.EmployeeNo";

        /// <summary>
        /// Collects the Ids of employees with any audited change at or after pChangeSince. Each of
        /// the thirteen UNION branches matches AuditHeader rows for one table by TableName, joins
        /// TableIdentification to that table's Id and then reaches the employee. The last branch
        /// matches Employee rows directly. Because the joins are INNER, an audit entry whose row
        /// has since been deleted contributes no Id. UNION removes duplicates, so an employee
        /// changed in several tables appears once, and ORDER BY 1 sorts by Id. The pTerm test
        /// repeats in every branch, and pChangeSince occurs thirteen times.
        /// </summary>
        public const string AccSqlAuditHeaderView =
                            "\t\t\t\t\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPLEAVE on EMPLEAVE.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPLEAVE.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPLEAVE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPBANK on EMPBANK.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPBANK.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPBANK' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPDEPART on EMPDEPART.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPDEPART.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPDEPART' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPGPCERTALLOW on EMPGPCERTALLOW.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPGPCERTALLOW.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPGPCERTALLOW' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPGPCERT on EMPGPCERT.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPGPCERT.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPGPCERT' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader) \r\n" +
                            "inner join EMPLEAVEPLAN on EMPLEAVEPLAN.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPLEAVEPLAN.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPLEAVEPLAN' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPEMAIL on EMPEMAIL.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPEMAIL.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPEMAIL' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPPHONE on EMPPHONE.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPPHONE.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPPHONE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader) \r\n" +
                            "inner join EMPPOSITION on EMPPOSITION.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPPOSITION.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPPOSITION' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPSUPER on EMPSUPER.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPSUPER.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPSUPER' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join EMPUNION on EMPUNION.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = EMPUNION.EmployeeId\r\n" +
                            "WHERE  TableName =  'EMPUNION' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM ((AuditHeader)\r\n" +
                            "inner join PAYSLIP on PAYSLIP.id = AuditHeader.TableIdentification)\r\n" +
                            "inner join employee on employee.id = PAYSLIP.EmployeeId\r\n" +
                            "WHERE  TableName =  'PAYSLIP' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "union\r\n" +
                            "SELECT Employee.Id FROM AuditHeader \r\n" +
                            "inner join employee on employee.id = AuditHeader.TableIdentification\r\n" +
                            "WHERE  TableName =  'EMPLOYEE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince \r\n" +
                            "AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))\r\n" +
                            "order by 1";

        /// <summary>
        /// Lists employee Ids in ascending order. With pTerm = 1 the two OR branches together admit
        /// every employee, since a TerminateDate is either set or null. Any other pTerm value
        /// returns only employees whose TerminateDate is null.
        /// </summary>
        public const string AccSqlAllEmps = " select Id from Employee where (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL)) order by id";
        /// <summary>
        /// Works like AccSqlAllEmps, except that pTerm = 1 admits a terminated employee only when
        /// TerminateDate is on or after pTermSince, plus all unterminated ones. With pTermSince at
        /// the start of a month, someone terminated in the previous month is excluded and someone
        /// terminated mid-month is kept. Any other pTerm returns only employees with a null
        /// TerminateDate. Rows come back in Id order.
        /// </summary>
        public const string AccSqlAllEmpsTerminatedSince = " select Id from Employee where (((:pTerm = 1) AND (TerminateDate >= :pTermSince)) OR (TerminateDate IS NULL)) order by id";

        /// <summary>
        /// Builds one Type, Code, Description list, taking the column names from the first UNION
        /// branch. Several sources are listed twice under different Type names: PayPeriod and
        /// PayFrequency, Super and SuperFund, Allowance and AddsDeds, Award and Awards, Tax and
        /// TaxScales, PayRate and Rate. Either name therefore finds the same entries. UNION removes
        /// duplicate triples. JobClassification takes the non-blank JobTitle values from Employee.
        /// Department rows carry the full backslash path as both Code and Description, and only
        /// departments that no other department names as ParentId are included. The Location branch
        /// has no such filter.
        /// </summary>
        public const string AccSqlLookupList =
            "  SELECT DISTINCT 'Bank' AS [Type], Name  AS [Code], Name AS [Description] FROM Bank \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'PayPeriod' , Description, Description FROM PayPeriod \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'PayFrequency' , Description, Description FROM PayPeriod \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Super', FundName, FundName FROM SuperFund \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'SuperFund', FundName, FundName FROM SuperFund \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Allowance', AllowanceKey, Description FROM Todays_Allowances \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'AddsDeds', AllowanceKey, Description FROM Todays_Allowances \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Award', AwardKey, Description FROM Todays_Awards \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Awards', AwardKey, Description FROM Todays_Awards \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Tax', TaxKey, Description FROM Todays_TaxTables \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'TaxScales', TaxKey, Description FROM Todays_TaxTables \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'PayRate', PayRateKey, Description FROM Todays_Payrates \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Rate', PayRateKey, Description FROM Todays_Payrates \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'LeaveReason', Type, ShortDesc FROM LeaveType \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Gender' As Type, Code, Description FROM LookupGender \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Title' As Type, Code, Description FROM LookupTitle \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'State' As Type, Code, Description FROM LookupState \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'MaritalStatus' As Type, Code, Description FROM LookupMaritalStatus \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'EmploymentType' As Type, Code, Description FROM LookupEmploymentType \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'Country' As Type, Code, Description FROM LookupCountry \r\n" +
                "                UNION \r\n" +
                "                SELECT DISTINCT 'JobClassification' As Type, JobTitle as Code, JobTitle as Description FROM Employee where jobTitle Is Not null AND TRIM(JobTitle) <> '' \r\n" +
                "                UNION \r\n" +
                "                SELECT 'Department', \r\n" +
                "\t                IIF(D6.Name is null, '', D6.Name + '\\') + IIF(D5.Name is null, '', D5.Name + '\\') + \r\n" +
                "\t                IIF(D4.Name is null, '', D4.Name + '\\') + IIF(D3.Name is null, '', D3.Name + '\\') + \r\n" +
                "\t                IIF(D2.Name is null, '', D2.Name + '\\') + IIF(D1.Name is null, '', D1.Name) as [Code], [Code] AS [Description] \r\n" +
                "                FROM \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "\t                Department AS D1 \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Department AS D2 on D2.Id = D1.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Department AS D3 on D3.Id = D2.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Department AS D4 on D4.Id = D3.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Department AS D5 on D5.Id = D4.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Department AS D6 on D6.Id = D5.ParentId  \r\n" +
                "                where not D1.Id in (select ParentId from Department) \r\n" +
                "                UNION \r\n" +
                "                SELECT 'Location', \r\n" +
                "\t                IIF(D6.Name is null, '', D6.Name + '\\') + IIF(D5.Name is null, '', D5.Name + '\\') + \r\n" +
                "\t                IIF(D4.Name is null, '', D4.Name + '\\') + IIF(D3.Name is null, '', D3.Name + '\\') + \r\n" +
                "\t                IIF(D2.Name is null, '', D2.Name + '\\') + IIF(D1.Name is null, '', D1.Name) as [Code], [Code] AS \r\n" +
                "                [Description] \r\n" +
                "                FROM \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "                ( \r\n" +
                "\t                Location AS D1 \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Location AS D2 on D2.Id = D1.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Location AS D3 on D3.Id = D2.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Location AS D4 on D4.Id = D3.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Location AS D5 on D5.Id = D4.ParentId \r\n" +
                "                ) \r\n" +
                "\t                LEFT JOIN Location AS D6 on D6.Id = D5.ParentId ";

        /// <summary>
        /// Reads every pay period with its description, frequency, PPE, PPE2 and
        /// PPE2IsLastDayOfMonth columns. There is no filter or ORDER BY, so the row order is
        /// whatever the database returns.
        /// </summary>
        public const string AccSqlPayFrequencyList =
                        "SELECT Description, Frequency, PPE, PPE2, PPE2IsLastDayOfMonth FROM PayPeriod";

        /// <summary>
        /// Reads payee and supplier fields for one employee number. Employee and Company are listed
        /// with a comma and no join condition, which makes a cross join: the matching employee
        /// appears once per Company row, so a single company record gives one row.
        /// SupplierOverseasIndicator is the text 'False' when the company Country equals
        /// 'Australia' and 'True' otherwise, including when Country is null. The constant columns
        /// are repeated unchanged in every row. An unknown employee number returns no rows.
        /// </summary>
        public const string TFNDByEmployeeCode =
                            "SELECT Employee.Id, TaxAreaCode as SupplierBranchNumber, 111 as SupplierTaxAgentNumber,    'A' as SupplierNameCode, TradingName as SupplierName, iif(Country = 'Australia', 'False', 'True') as SupplierOverseasIndicator,    'BUS' as SupplierAddressUsageCode,    EmployeeNo as EmpCode, LastName, FirstName, TaxFileNo as TFN from Employee, Company where EmployeeNo = :pmEmployeeCode";


        /// <summary>
        /// Holds the same text as TFNDByEmployeeCode, character for character, so both return
        /// identical rows for a given :pmEmployeeCode. An edit to one does not carry over to the
        /// other.
        /// </summary>
        public const string TFNDPayee = "SELECT Employee.Id, TaxAreaCode as SupplierBranchNumber, 111 as SupplierTaxAgentNumber,    'A' as SupplierNameCode, TradingName as SupplierName, iif(Country = 'Australia', 'False', 'True') as SupplierOverseasIndicator,    'BUS' as SupplierAddressUsageCode,    EmployeeNo as EmpCode, LastName, FirstName, TaxFileNo as TFN from Employee, Company where EmployeeNo = :pmEmployeeCode";
        public const string TFNDPayeeAddress = "SELECT Id, iif(Country = 'Australia', 'False', 'True') as AddressDetailsOverseasAddressIndicatorField,    'BUS' as AddressDetailsUsageCodeField, Contact as AddressDetailsAttentionToTextField,    Address as AddressDetailsLine1TextField, '' as AddressDetailsLine2TextField,    '' as AddressDetailsLine3TextField, '' as AddressDetailsLine4TextField,    City as AddressDetailsLocalityNameTextField,    Postcode as AddressDetailsPostcodeTextField, State as AddressDetailsStateOrTerritoryCodeField,    Country as AddressDetailsCountryNameTextField, iif(Country = 'Australia', 'AU', Country) as  AddressDetailsCountryCodeField from Company ";

        /// <summary>
        /// Reads pay event headers from EmpPayEvnt, with Id renamed idPayEvnt. That value matches
        /// EmpPayEvntEmp.EmpPayEvntID, which AccSqlPayEvntEmp filters on through :pIdPayEvnt. There
        /// is no filter or order, and the trailing space lets a WHERE or ORDER BY clause be
        /// appended. Totals such as PayerTotalPaygwAmount and PayerTotalGrossPayments come back as
        /// stored and are not recomputed from the child rows.
        /// </summary>
        public const string AccSqlPayEvnt =
            "SELECT Id as idPayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, " +
            "PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerAddressLine1, PayerAddressLine2, PayerSuburbOrTown, PayerStateOrTerritory, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPayments, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId from EmpPayEvnt ";

        /// <summary>
        /// Reads the employee rows of one pay event, ordered by Id through ORDER BY 1. Id is
        /// renamed idPayEvntEmp, which is the value the termination, allowance-item and
        /// deduction-item queries below take as :pIdPayEvntEmp. EmpPayEvntID is renamed PayEvntID
        /// to tie each row back to its header. PeriodID is the constant 0 in every row. Date of
        /// birth comes back as three separate day, month and year columns.
        /// </summary>
        public const string AccSqlPayEvntEmp =
            "SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, " +
            "PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

        /// <summary>
        /// Reads the termination payment rows of one pay event employee, matched on
        /// EmpPayEvntEmpID. An employee with no such payment returns no rows. The tax-free, taxable
        /// and withholding amounts come back as stored, and no totals are computed here.
        /// </summary>
        public const string AccSqlPayEvntEmpEtp =
            "SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

        /// <summary>
        /// Reads the allowance items of one pay event employee. AllowanceType and
        /// OtherAllowanceType are returned side by side as stored, in no set order.
        /// </summary>
        public const string AccSqlPayEvntEmpAllowanceItem =
            "SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

        /// <summary>
        /// Reads the deduction items of one pay event employee, each as a DeductionType with its
        /// amount, in no set order.
        /// </summary>
        public const string AccSqlPayEvntEmpDeductionItem =
            "SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

        /// <summary>
        /// Reads headers from Stp2PayEvnt, the top of the structure the queries below walk down.
        /// Employee rows are fetched by :pIdStp2PayEvnt. Deduction, super entitlement, RFB and
        /// income stream rows are fetched by :pIdStp2PayEvntEmp. Allowance, termination, lump sum,
        /// paid leave and salary sacrifice rows are fetched by :pIdStp2PayEvntEmpIncomeStream.
        /// PreviousBmsId and the two child support columns are null in every row, and gross
        /// payments are read from PayerTotalGrossPaymentsAmount. The trailing space lets a clause
        /// be appended.
        /// </summary>
        public const string AccSqlPayEvnt0004 =
            "SELECT Id as idStp2PayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, " +
            "PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPaymentsAmount, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId, null as PreviousBmsId,  null as ChildSupportTotalGarnisheeAmount, null as ChildSupportTotalDeductionsAmount from Stp2PayEvnt ";

        /// <summary>
        /// Reads the employee rows of one Stp2PayEvnt, ordered by Id. The renamed Id,
        /// idPayEvnt0004Emp, is the value the deduction, super entitlement, RFB and income stream
        /// queries take as :pIdStp2PayEvntEmp. PeriodID is the constant 0 and
        /// PayeePreviousPayrollID is null in every row.
        /// </summary>
        public const string AccSqlPayEvnt0004Emp =
        "SELECT Id as idPayEvnt0004Emp, Stp2PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, " +
        "PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, EmploymentBasisCode, CessationTypeCode, TaxTreatmentCode, TaxOffsetAmount, PeriodStartDate, PeriodEndDate, FinalEventIndicator,  ErrorMessage, null as PayeePreviousPayrollID from Stp2PayEvntEmp WHERE Stp2PayEvntID = :pIdStp2PayEvnt order by 1";

        /// <summary>
        /// Reads the deduction items of one Stp2PayEvntEmp row. An employee without deductions
        /// returns no rows.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpDeductionItem =
        "SELECT Id as idPayEvnt0004EmpDeductionItem, Stp2PayEvntEmpID, DeductionType, PayeeDeductionAmount from Stp2PayEvntEmpDeductionItem WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

        /// <summary>
        /// Reads the year-to-date super entitlement rows of one Stp2PayEvntEmp row, each with its
        /// type code and amount as stored.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpSuperEntitlementYTD =
        "SELECT Id as idPayEvnt0004EmpSuperEntitlementYtd, Stp2PayEvntEmpID, SuperEntitlementTypeCode, SuperEntitlementAmount from Stp2PayEvntEmpSuperEntitlementYTD WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

        /// <summary>
        /// Reads the RFB rows of one Stp2PayEvntEmp row, each with its exemption status code and
        /// amount.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpRFB =
        "SELECT Id as idPayEvnt0004EmpRfb, Stp2PayEvntEmpID, RfbExemptionStatusCode, PayeeRfbAmount from Stp2PayEvntEmpRFB WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

        /// <summary>
        /// Reads the income streams of one Stp2PayEvntEmp row. Id is renamed
        /// idPayEvnt0004EmpIncomeStream, which is the value the allowance, termination, lump sum,
        /// paid leave and salary sacrifice queries take as :pIdStp2PayEvntEmpIncomeStream.
        /// ForeignTaxPaidAmount and ExemptForeignIncomeAmount are null in every row; the other
        /// amounts come from the table.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpIncomeStream =
        "SELECT Id as idPayEvnt0004EmpIncomeStream, Stp2PayEvntEmpID, IncomeStreamTypeCode, CountryCode, PaygwAmount, Null as ForeignTaxPaidAmount, Null as ExemptForeignIncomeAmount, GrossAmount, OvertimeAmount, BonusesAndCommissionsAmount, DirectorsFeesAmount, CdepAmount from Stp2PayEvntEmpIncomeStream WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

        /// <summary>
        /// Reads the allowance items of one income stream, matched on Stp2PayEvntEmpIncomeStreamID
        /// rather than on the employee row.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpAllowanceItem =
        "SELECT Id as idPayEvnt0004EmpAllowanceItem, Stp2PayEvntEmpIncomeStreamID, AllowanceTypeCode, OtherAllowanceTypeDescription, PayeeAllowanceAmount from Stp2PayEvntEmpAllowanceItem WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

        /// <summary>
        /// Reads the termination payment rows of one income stream, with their tax-free, taxable
        /// and withholding amounts as stored.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpEtp =
        "SELECT Id as idPayEvnt0004EmpEtp, Stp2PayEvntEmpIncomeStreamID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent, PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from Stp2PayEvntEmpEtp WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

        /// <summary>
        /// Reads the lump sum rows of one income stream, each with its type code, LumpSumFY and
        /// amount.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpLumpSumPayment =
        "SELECT Id as idPayEvnt0004EmpLumpSumPayment, Stp2PayEvntEmpIncomeStreamID, LumpSumTypeCode, LumpSumFY, LumpSumPaymentAmount from Stp2PayEvntEmpLumpSumPayment WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

        /// <summary>
        /// Reads the paid leave rows of one income stream, each with its type code and amount.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpPaidLeave =
        "SELECT Id as idPayEvnt0004EmpPaidLeave, Stp2PayEvntEmpIncomeStreamID, PaidLeaveTypeCode, PaidLeavePaymentAmount from Stp2PayEvntEmpPaidLeave WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

        /// <summary>
        /// Reads the salary sacrifice rows of one income stream, each with its type code and
        /// amount.
        /// </summary>
        public const string AccSqlPayEvnt0004EmpSalarySacrifice =
        "SELECT Id as idPayEvnt0004EmpSalarySacrifice, Stp2PayEvntEmpIncomeStreamID, SalarySacrificeTypeCode, SalarySacrificeAmount from Stp2PayEvntEmpSalarySacrifice WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";


        /// <summary>
        /// Reads SbrHeader rows with Id renamed idSbrHeader. SbrDocumentLink and SbrConnection rows
        /// point back to a header through SbrHeaderId. There is no filter, and the trailing space
        /// lets a clause be appended.
        /// </summary>
        public const string AccSqlSbrHeader =
            "SELECT Id as idSbrHeader, DateCreated, StatusDate, Status, AttemptCount, Response, DetailedResponse," +
            "  ServiceType, ServiceParameters, ReceiptId, ReceiptPayload, SbrDocumentId from SbrHeader ";

        /// <summary>
        /// Reads the links between a header and its documents, one row per SbrHeaderId and
        /// SbrDocumentId pair, unfiltered.
        /// </summary>
        public const string AccSqlSbrDocumentLink =
            "SELECT Id as idSbrDocumentLink, SbrHeaderId, SbrDocumentId from SbrDocumentLink ";

        /// <summary>
        /// Reads connection records for headers, including request and response payloads and
        /// receipt fields, unfiltered and unordered.
        /// </summary>
        public const string AccSqlSbrConnection =
      "SELECT Id as idSbrConnection, SbrHeaderId, ConnectionTime, ConnectionStatus, Attempt, Response, DetailedResponse, XbrlRequest, XbrlResponse, ReceiptId, ReceiptPayload from SbrConnection ";

        /// <summary>
        /// Lists each employee that has at least one EmpLeave row, once, with number and names. The
        /// GROUP BY on all four columns collapses the many leave rows per employee into a single
        /// row, and employees without leave rows are absent because the join is INNER.
        /// </summary>
        public const string AccSqlEmployeeLeaveBasic = "select EmployeeId,  EmployeeNo , LastName , FirstName from " +
                                                        " (" +
                                                        "     (" +
                                                        "         empleave" +
                                                        "     )" +
                                                        "     inner join employee on employee.id = empleave.employeeid" +
                                                        "  )" +
                                                        "  group by " +
                                                        " EmployeeId, EmployeeNo, LastName, FirstName ";

        /// <summary>
        /// Totals the unprocessed staged leave hours of one employee number for one leave type,
        /// scaling the stored sum by 24 into hours. Because the result is grouped by employee Id,
        /// no matching staged rows gives no row at all rather than a zero, so an empty result has
        /// to be read as 0. Two employees sharing the same EmployeeNo would each produce a row.
        /// </summary>
        public const string AccSqlEmployeeLeaveUnprocessedStagedView =
            "select Sum(StagedLeavePlan.Hours * 24) as UnprocessedHours from \r\n" +
            "             (\r\n" +
        "\t            (\r\n" +
            "\t\t            employee\r\n" +
            "\t            )\r\n" +
            "\t            inner join StagedLeavePlan on StagedLeavePlan.EmployeeId = employee.Id \r\n" +
            "            )\r\n" +
            "            where \r\n" +
        "            StagedLeavePlan.Processed = false and employee.EmployeeNo = :pEmpCode and StagedLeavePlan.LeaveTypeId = :pLeaveTypeId\r\n" +
            "            group by employee.id";

        /// <summary>
        /// Totals the hours of leave plans with Status 1 for one employee number and leave type,
        /// scaled by 24 into hours. Only plans whose PaymentPPE matches none of the PeriodEnding
        /// values among that employee's payslips are counted, so a plan whose pay period already
        /// has a payslip is left out. As in the staged query, no qualifying plan yields no row
        /// rather than a zero.
        /// </summary>
        public const string AccSqlEmployeeLeaveUnprocessedPlanView =
            "select Sum(EmpLeavePlan.Hours* 24) as UnprocessedHours from\r\n" +
            "            (\r\n" +
            "                (\r\n" +
            "\t                employee\r\n" +
            "\r\n" +
            "                )\r\n" +
            "                inner join EmpLeavePlan on EmpLeavePlan.EmployeeId = employee.Id\r\n" +
            "            )\r\n" +
            "            where\r\n" +
            "                EmpLeavePlan.Status = 1 and employee.EmployeeNo = :pEmpCode and EmpLeavePlan.LeaveTypeId = :pLeaveTypeId\r\n" +
            "                and EmpLeavePlan.PaymentPPE not in (select PeriodEnding from Payslip where EmployeeId = employee.Id)\r\n" +
            "            group by employee.id";

        /// <summary>
        /// Computes per-leave-type figures for one employee number, excluding type 2, from the
        /// Entitlement column. PostEntHours is sum(Entitlement) times 24, and PostEntDays divides
        /// it by HoursPerDay, or is 0 when HoursPerDay is not positive. An Entitlement total of
        /// 0.625 with NormalDayHours 0.3125 gives 15 hours at 7.5 hours per day, which is 2 days.
        /// Terminated is the constant 0 in every row. Types other than 1, 3 and 4 are
        /// UserDefinedLeave when the entitlement sum is positive and OtherLeave otherwise. The
        /// inner joins require a Todays_awards row for the employee's award.
        /// </summary>
        public const string AccSqlEmpLeaveBasicView =
            "select max(EmpLeave.Id) as idEmployeeLeave, employee.EmployeeNo as empCode, FirstName, LastName as Surname,  0 as Terminated, employee.TerminateDate as TerminationDate,  \r\n" +
            "                iif(leavetype.id = 1, 'AnnualLeave', iif(leavetype.id = 3, 'SickLeave', iif(leavetype.id = 4, 'LongServiceLeave', iif(sum(Entitlement) > 0, 'UserDefinedLeave', 'OtherLeave')))) as LeaveType, iif(leavetype.id > 4, LeaveType.Type, '') as LeaveCode,  \r\n" +
            "                iif(employee.NormalDayHoursUseAward = true, todays_awards.NormalDayHours* 24, employee.NormalDayHours* 24) as HoursPerDay,  \r\n" +
            "                0 as YTDLoading, \r\n" +
            "                max(fromDate) as PostEntDate, \r\n" +
            "                sum(Entitlement) * 24 as PostEntHours, \r\n" +
            "                iif(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) as PostEntDays,\r\n" +
            "                null as PostProDate,  \r\n" +
            "                0 as PostProHours,  \r\n" +
            "                0 as PostProDays,  \r\n" +
            "                Date() as CurrentAccrualDate,  \r\n" +
            "                0 as CurrentAccrualHours,  \r\n" +
            "                0 as PreEntHours,  \r\n" +
            "                0 as PreEntDays,  \r\n" +
            "                null as TakenDate,  \r\n" +
            "                0 as TakenHours,  \r\n" +
            "                false as SuspendEnt,  \r\n" +
            "                false as FirstEntPeriod,  \r\n" +
            "                0 as Pre78EntHours,  \r\n" +
            "                0 as Pre78EntDays,  \r\n" +
            "                false as [Grant],  \r\n" +
            "                0 as NonEntMonths,  \r\n" +
            "                null as SuspendFrom,  \r\n" +
            "                null as SuspendTo,  \r\n" +
            "                false as NonEntMet,  \r\n" +
            "                0 as CostCode,   \r\n" +
            "                0 as LeaveShifts,\r\n" +
            "-               0 as DaysPerWeek\r\n" +
            "                from\r\n" +
            "                (\r\n" +
            "                    (\r\n" +
            "                        (\r\n" +
            "                            (\r\n" +
            "                                    empleave\r\n" +
            "                                )\r\n" +
            "                                inner join employee on employee.id = empleave.employeeid\r\n" +
            "                            )\r\n" +
            "                            inner join todays_awards on todays_awards.awardkey = employee.awardkey\r\n" +
            "                    )\r\n" +
            "                    inner join leavetype on leavetype.id = empleave.leavetypeid  \r\n" +
            "                )\r\n" +
            "                where employee.EmployeeNo = :pEmpCode and leavetype.id<> 2\r\n" +
            "                group by employee.id, EmployeeNo, FirstName, LastName, employee.TerminateDate, LeaveType.Id, LeaveType.Type, LeaveType.Description,\r\n" +
            "                    employee.NormalDayHoursUseAward, todays_awards.NormalDayHours, employee.NormalDayHours";


        /// <summary>
        /// Computes per-leave-type balances for one employee number. Each award leave is joined to
        /// its awardleavehours rows and grouped by awh.rate, so an award leave with two different
        /// rates gives two rows for the same leave type. Balances use the accrued, adjustment,
        /// taken and surrendered sums times 24, as in AccSqlEmpLeaveView. The HAVING clause keeps
        /// types 1, 3 and 4, plus any other type whose rate sum is positive or whose award leave
        /// adds make-up hours, so no row comes out labelled OtherLeave. An award leave with no
        /// awardleavehours rows drops out, because that join is INNER.
        /// </summary>
        public const string AccSqlEmployeeLeaveView =
                            "select \r\n\t                                max(EmpLeave.Id) as idEmployeeLeave, \r\n\t                                employee.EmployeeNo as empCode, \r\n\t                                FirstName, \r\n\t                                LastName as Surname,  \r\n\t                                iif(IsNull(TerminateDate), 0, 1) as Terminated, TerminateDate as TerminationDate,  \r\n\t                                iif(leavetype.id = 1, 'AnnualLeave', iif(leavetype.id = 3, 'SickLeave', iif(leavetype.id = 4, 'LongServiceLeave', iif(sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave, 'UserDefinedLeave', 'OtherLeave')))) as LeaveType, \r\n\t                                iif(leavetype.id > 4, LeaveType.Type, '') as LeaveCode,  \r\n\t                                iif(employee.NormalDayHoursUseAward = true, todays_awards.NormalDayHours * 24, employee.NormalDayHours * 24) as HoursPerDay,  \r\n\t                                sum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 AS PostEntHours,\r\n\t                                sum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 as CurrentAccrualHours,\t\t                            \r\n\t                                iif(HoursPerDay > 0, CurrentAccrualHours / HoursPerDay, 0 ) as CurrentAccrualDays,\t\t\t\t\t\t\t\t\t\r\n\t                                \r\n\t                                max(fromDate) as PostEntDate, \t\t\t\t\t\t\r\n\t                                iif(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) as PostEntDays, \r\n\t\t\t\t                                \r\n\t                                null as PostProDate,  \r\n\t                                sum(Accrued) * 24 as PostProHours,  \r\n\t                                0 as PostProDays,  \r\n\t                                Date() as CurrentAccrualDate, \t\t\t\t\t\r\n\t                                0 as YTDLoading, \t\t\r\n\t                                sum(Adjustment) * 24 as PreEntHours,  \r\n\t                                0 as PreEntDays,  \r\n\t                                Sum(empleave.Taken * 24) AS TakenHours,  \r\n\t                                Sum(empleave.Surrendered * 24) AS Pre78EntHours,  \r\n\t                                false as SuspendEnt,  \r\n\t                                false as FirstEntPeriod,  \r\n\t                                 \r\n\t                                0 as Pre78EntDays,  \r\n\t                                false as [Grant],  \r\n\t                                0 as NonEntMonths,  \r\n\t                                null as SuspendFrom,  \r\n\t                                null as SuspendTo,  \r\n\t                                false as NonEntMet,  \r\n\t                                0 as CostCode,  \r\n\t                                LeaveType.Id as DefTakenDays,  \r\n\t                                max(fromDate) as EntitlementDate, \r\n\t                                max(fromDate) as ProrataDate, \r\n\t                                null as DefPostEntDate, \r\n\t                                0 as DefPostEntHours, \r\n\t                                0 as DefPostEntDays, \r\n\t                                null as DefPostProDate,\r\n\t                                0 as DefPostProHours, \r\n\t                                0 as DefPostProDays, \r\n\t                                null as DefTakenDate, \r\n\t                                0 AS DefTakenHours,\r\n\t                                LeaveType.Id as DaysPerWeek,\r\n\t                                Date() as LatestBalanceDate,\r\n\t                                0 as DailyAccrualHoursRate,\r\n\t                                0 as UnprocessedHours,\r\n\t                                0 as UnprocessedDays\r\n                                from   \r\n\t                                (((((empleave  \r\n\t\t                                inner join employee on employee.id = empleave.employeeid )  \r\n\t\t                                inner join todays_awards on todays_awards.awardkey = employee.awardkey)\r\n\t\t                                inner join leavetype on leavetype.id = empleave.leavetypeid)\r\n\t\t                                INNER JOIN awardleave AS AWL ON AWL.AwardId = todays_awards.Id and AWL.LeavetypeId = leavetype.Id)\r\n\t\t                                INNER JOIN awardleavehours awh on awh.awardleaveid = AWL.id)\r\n                                where employee.EmployeeNo = :pEmpCode and leavetype.id <> 2\r\n                                group by employee.id, EmployeeNo, FirstName, LastName, TerminateDate, LeaveType.Id, LeaveType.Type, LeaveType.Description,\r\n\t\t                                employee.NormalDayHoursUseAward, todays_awards.NormalDayHours, employee.NormalDayHours,awh.rate, awl.MakeUpHoursAddToThisLeave\t\t\r\n                                having  leaveType.id in (1,3,4) or (sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave)";
        /// <summary>
        /// Works like AccSqlEmployeeLeaveView, but groups by each awardleavehours band (calculation
        /// type, rate and DaysEmployed) and has no HAVING filter. DailyAccrualHoursRate turns the
        /// band rate into a per-day figure: type 2 divides by 365, type 4 uses the rate as is, type
        /// 5 multiplies by 12 and divides by 365, and any other type gives 0. For example, rate 146
        /// with type 2 gives 0.4, and rate 12.5 with type 5 gives 150 / 365, about 0.41.
        /// Pre78EntDays returns the band's DaysEmployed, and NonEntMonths is the constant 1.
        /// </summary>
        public const string AccSqlEmployeeLeaveAwardTypesView =
            "select \r\n\t\t                        max(EmpLeave.Id) as idEmployeeLeave, employee.EmployeeNo as empCode, FirstName, LastName as Surname,  iif(IsNull(TerminateDate), 0, 1) as Terminated, TerminateDate as TerminationDate,  \r\n\t\t                        iif(leavetype.id = 1, 'AnnualLeave', iif(leavetype.id = 3, 'SickLeave', iif(leavetype.id = 4, 'LongServiceLeave', iif(sum(awh.Rate) > 0 or aw1.MakeUpHoursAddToThisLeave, 'UserDefinedLeave', 'OtherLeave')))) as LeaveType, iif(leavetype.id > 4, LeaveType.Type, '') as LeaveCode,  \r\n\t\t                        iif(employee.NormalDayHoursUseAward = true, todays_awards.NormalDayHours * 24, employee.NormalDayHours * 24) as HoursPerDay,  \r\n\t                            \r\n\t\t\t\t\t\t\t\tsum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 AS PostEntHours,\r\n\t\t                        sum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 as CurrentAccrualHours,\t\t                            \r\n\t\t                        iif(HoursPerDay > 0, CurrentAccrualHours / HoursPerDay, 0 ) as CurrentAccrualDays,\r\n\t\t\r\n\t\t                        max(fromDate) as PostEntDate,  \r\n\t\t                        iif(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) as PostEntDays, \r\n\r\n\t\t                        null as PostProDate,  \r\n\t\t                        sum(Accrued) * 24 as PostProHours,  \r\n\t\t                        0 as PostProDays,  \r\n\r\n\t\t                        Date() as CurrentAccrualDate,  \r\n\t\t                        0 as YTDLoading, \r\n\t\t                        sum(Adjustment) * 24 as PreEntHours,  \r\n\t\t                        0 as PreEntDays,  \r\n\t\t                        Sum(empleave.Taken * 24) AS TakenHours,\r\n\t\t\t\t\t\t\t\tSum(empleave.Surrendered * 24) AS Pre78EntHours,  \r\n\t\t                        false as SuspendEnt,  \r\n\t\t                        false as FirstEntPeriod,   \r\n\t\t                        awh.DaysEmployed as Pre78EntDays,  \r\n\t\t                        false as [Grant],  \r\n\t\t                        1 as NonEntMonths,  \r\n\t\t                        null as SuspendFrom,  \r\n\t\t                        null as SuspendTo,  \r\n\t\t                        false as NonEntMet,  \r\n\t\t                        0 as CostCode,  \r\n\t\t                        null as DefPostEntDate, \r\n\t\t                        0 as DefPostEntHours, \r\n\t\t                        0 as DefPostEntDays, \r\n\t\t                        null as DefPostProDate,\r\n\t\t                        0 as DefPostProHours, \r\n\t\t                        0 as DefPostProDays, \t\t                        \r\n\t\t                        max(fromDate) as EntitlementDate, \r\n\t\t                        max(fromDate) as ProrataDate, \r\n                                null as DefTakenDate, \r\n\t                            0 AS DefTakenHours,\r\n\t\t                        LeaveType.Id as DefTakenDays,\r\n\t\t                        MAX(LeaveType.Id) as DaysPerWeek,\t\t                           \r\n\t\t                        iif (awh.calculationtype = 2, awh.Rate / 365, iif (awh.calculationtype = 4, awh.Rate, iif (awh.calculationtype = 5, (awh.Rate * 12 / 365), 0))) as DailyAccrualHoursRate,    \r\n\t\t                        Date() as LatestBalanceDate,                                        \r\n\t\t                        0 as UnprocessedHours,\r\n\t\t                        0 as UnprocessedDays\r\n                        from   \r\n\t\t                        (\r\n\t\t\t                        (\r\n\t\t\t\t                        (\r\n\t\t\t\t\t                        (  \r\n\t\t\t\t\t\t                        (  \r\n\t\t\t\t\t\t\t                        empleave  \r\n\t\t\t\t\t\t                        )  \r\n\t\t\t\t\t\t                        inner join employee on employee.id = empleave.employeeid  \r\n\t\t\t\t\t                        )  \r\n\t\t\t\t\t                        inner join leavetype on leavetype.id = empleave.leavetypeid  \r\n\t\t\t\t                        )\r\n\t\t\t\t                        inner join todays_awards on todays_awards.awardkey = employee.awardkey\r\n\t\t\t                        )\r\n\t\t\t                        inner join awardleave aw1 on aw1.awardid = todays_awards.id and aw1.leavetypeId = leavetype.id\r\n\t\t                        )\r\n\t\t                        inner join awardleavehours awh on awh.awardleaveid = aw1.id \r\n                        where employee.EmployeeNo = :pEmpCode  and   leavetype.id <> 2\r\n                        group by  employee.id, employee.EmployeeNo, FirstName, LastName, TerminateDate, LeaveType.Id, LeaveType.Type, LeaveType.Description, aw1.parentid, awh.calculationtype, awh.Rate,\r\n\t\t                        employee.NormalDayHoursUseAward, todays_awards.NormalDayHours, employee.NormalDayHours,aw1.MakeUpHoursAddToThisLeave,awh.DaysEmployed";

        /// <summary>
        /// Returns the employee row at position {0}, counting by Id from 1, within pay event
        /// :piPayEvntID. {0} must be replaced with a positive whole number. The inner query keeps
        /// the first {0} rows by Id, and the outer query sorts them by Id descending and takes TOP
        /// 1, which is the last of them. With ids 10, 11, 15 and 20 and {0} = 3, the inner set is
        /// 10, 11, 15 and the result is 15. An event with fewer than {0} rows returns its highest
        /// Id, and an event with no rows returns nothing.
        /// </summary>
        public const string AccSqlPayEvntByLocationId =
            "select top 1 id as idPayEvntEmp, empPayEvntID as PayEvntID, * from \r\n" +
            "            (\r\n" +
            "                select top {0} * from emppayevntemp\r\n" +
            "                where EmpPayEvntID = :piPayEvntID\r\n" +
            "                order by id\r\n" +
            "            )\r\n" +
            "            order by 1 desc";

        /// <summary>
        /// Applies the same position-based selection to Stp2PayEvntEmp for event :pIdStp2PayEvnt:
        /// it takes the first {0} rows by Id, then the highest Id among them. Id is also returned
        /// as idStp2PayEvntEmp and Stp2PayEvntID as PayEvntID, alongside every table column through
        /// *.
        /// </summary>
        public const string AccSqlPayEvnt0004ByLocationId =
            "select top 1 id as idStp2PayEvntEmp, Stp2PayEvntID as PayEvntID, * from \r\n" +
            "            (\r\n" +
            "                select top {0} * from Stp2PayEvntEmp\r\n" +
            "                where Stp2PayEvntID = :pIdStp2PayEvnt\r\n" +
            "                order by id\r\n" +
            "            )\r\n" +
            "            order by 1 desc";



        /// <summary>
        /// Stores a message on one EmpPayEvnt header. The new text replaces any earlier value
        /// rather than being appended, and an id that matches no row updates nothing.
        /// </summary>
        public const string AccSqlUpdateEmpPayEvnt =
                            "UPDATE EmpPayEvnt SET ErrorMessage = :message WHERE id = :id";

        /// <summary>
        /// Stores a message on one EmpPayEvntEmp row by id, replacing any earlier value. An
        /// unmatched id changes no rows.
        /// </summary>
        public const string AccSqlUpdateEmpPayEvntEmp =
            "UPDATE EmpPayEvntEmp SET ErrorMessage = :message WHERE id = :id";


        /// <summary>
        /// Stores a message on one Stp2PayEvnt header by id, replacing any earlier value. An
        /// unmatched id changes no rows.
        /// </summary>
        public const string AccSqlUpdatePayEvnt0004 =
            "UPDATE Stp2PayEvnt SET ErrorMessage = :message WHERE id = :id";

        /// <summary>
        /// Stores a message on one Stp2PayEvntEmp row by id, replacing any earlier value. An
        /// unmatched id changes no rows.
        /// </summary>
        public const string AccSqlUpdatePayEvnt0004Emp =
            "UPDATE Stp2PayEvntEmp SET ErrorMessage = :message WHERE id = :id";


        /// <summary>
        /// Inserts one SbrConnection row per call against a header. The ten named parameters follow
        /// the ten columns in the same order. A provider that binds by position rather than by name
        /// needs the values added in exactly that order, so the column list and parameter list must
        /// change together.
        /// </summary>
        public const string AccSqlInsertSbrConnection =
            "INSERT INTO SbrConnection (SbrHeaderId, ConnectionTime, ConnectionStatus, RetryAttempt, Response, DetailedResponse, XbrlRequest, XbrlResponse, ReceiptId, ReceiptPayload) VALUES (:sbrHeaderId, :connectionTime, :connectionStatus, :attempt, :response, :detailedResponse, :xbrRequest, :xbrResponse, :receiptId, :reciptPayload)";

        /// <summary>
        /// Reads PayslipPDF rows whose PayslipId is at or below :pBatchId, so the parameter is
        /// compared with payslip ids. Each row carries an empty attachmentName, PeriodId 10,
        /// DateCreated set to the current date, PayType as DocumentType, PayslipId as AdviceNumber
        /// and the stored PDFData as the contents.
        /// </summary>
        public const string AccSqlPaySlipPdf_DeleteLater =
            "Select id as idPDFAttachment, '' as attachmentName, EmployeeId , EmployeeNO as EmpCode, PeriodStart as PeriodStart, PeriodEnding as PeriodEnd, Date() as DateCreated, 10 as PeriodId, PayType as DocumentType, PayslipId as AdviceNumber,  PDFData as AttachmentContents from PayslipPDF where PayslipId <= :pBatchId";

        /// <summary>
        /// Reads one PDF row by PayslipPDF.Id, with totals from its payslip. AdviceNumber is
        /// PayType plus 1, so PayType 0 becomes 1. TotalSuper sums Super from paysliptotals for the
        /// payslip and is null when there are none. PayAdviceDate takes the latest EFTDate through
        /// the first link present, checked in this order: EftAuditEmpBank, then the non-bank link
        /// on the payslip bank row, then the non-bank link on the payslip; otherwise it is today.
        /// Every link is a LEFT JOIN, so several bank rows or links give one output row per
        /// combination.
        /// </summary>
        public const string AccSqlPaySlipPdfOld =
            "Select PayslipPDF.id as idPayAdvicePDF, EmployeeNO as EmpCode, Payslip.PayType + 1 as AdviceNumber, PayslipPDF.PeriodStart, \r\n" +
            "\t                    PayslipPDF.PeriodEnding as PeriodEnd, 1 as PeriodId, Date() as DateCreated, Gross as TotalGross, (select sum(Super) from paysliptotals where payslipid = payslip.id) as TotalSuper,\r\n\t\t                    iif(not EftAuditEmpBank.id is null, \r\n\t\t\t                    (select max(EFTDate) from EftAudit where EftAudit.Id = EftAuditEmpBank.id),\r\n\t\t\t\t                    iif(not ea1.id is null, \t\r\n\t\t\t\t\t                    (select max(EFTDate) from EftAudit where EftAudit.Id =  ea1.id),\t\r\n\t\t\t\t\t\t                    iif(not ea2.id is null, \t\r\n\t\t\t\t\t\t\t                    (select max(EFTDate) from EftAudit where EftAudit.Id =  ea2.id), Date()))) as PayAdviceDate,\r\n" +
            "\t                    Net as TotalNet, Tax as TotalTax, PdfData as PDFContents \r\n" +
            "                from \r\n" +
            "                (\r\n" +
            "\t                (\r\n" +
            "\t\t                (\r\n" +
            "\t\t\t                (\r\n" +
            "\t\t\t\t                (\r\n" +
            "\t\t\t\t\t                (\r\n" +
            "\t\t\t\t\t\t                PayslipPDF\r\n" +
            "\t\t\t\t\t                )\r\n" +
            "\t\t\t\t                )\r\n" +
            "\t\t\t\t                inner join Payslip on Payslip.id = PayslipPDF.PayslipId\r\n" +
            "\t\t\t                )\r\n" +
            "\t\t\t                left join payslipbank on payslipbank.payslipid = payslip.id\r\n" +
            "\t\t                )\r\n" +
            "\t\t                left join EftAuditEmpBank on payslipbank.id = EftAuditEmpBank.payslipbankid\r\n" +
            "\t                )\r\n" +
            "\t                left join EftAuditEmpNonBank as ea1 on payslipbank.id = ea1.payslipbankid \r\n" +
            "                )\r\n" +
            "                left join EftAuditEmpNonBank as ea2 on payslip.id = ea2.payslipid \r\n" +
            "                where PayslipPDF.Id = :pBatchId";

        /// <summary>
        /// Reads one PDF row by PayslipPDF.Id with payslip totals, returning the current date as
        /// PayAdviceDate. payslipbank is an INNER JOIN here, so a payslip without a payslipbank row
        /// returns nothing. A payslip with several bank rows returns one row per bank row, further
        /// multiplied by matching rows from the two EFT derived tables. AdviceNumber is PayType
        /// plus 1, and TotalSuper is the paysliptotals Super sum.
        /// </summary>
        public const string AccSqlPaySlipPdfBest =
            "Select PayslipPDF.id as idPayAdvicePDF, EmployeeNO as EmpCode, Payslip.PayType + 1 as AdviceNumber, PayslipPDF.PeriodStart, \r\n" +
            "\t                PayslipPDF.PeriodEnding as PeriodEnd, 1 as PeriodId, Date() as DateCreated, Gross as TotalGross, (select sum(Super) from paysliptotals where payslipid = payslip.id) as TotalSuper,\r\n" +
            "                    Date() as PayAdviceDate,\r\n" +
            "\t                \r\n" +
            "                    Net as TotalNet, Tax as TotalTax, PdfData as PDFContents \r\n" +
            "                from \r\n" +
            "                (\r\n" +
            "\t                (\r\n" +
            "\t\t                (\r\n" +
            "\t\t\t                (\r\n" +
            "\t\t\t\t                (\r\n" +
            "\t\t\t\t\t                (\r\n" +
            "\t\t\t\t\t\t                PayslipPDF\r\n" +
            "\t\t\t\t\t                )\r\n" +
            "\t\t\t\t                )\r\n" +
            "\t\t\t\t                inner join Payslip on Payslip.id = PayslipPDF.PayslipId\r\n" +
            "\t\t\t                )\r\n" +
            "\t\t\t                inner join payslipbank on payslipbank.payslipid = payslip.id\r\n" +
            "\t\t                )\r\n" +
            "\t\t                left join \r\n                        (\r\n" +
            "                            select PayslipBankId, EftDate as EftBankDate\r\n" +
            "                            from ((EftAuditEmpBank)\r\n" +
            "                            inner join EftAudit on EftAuditEmpBank.EftAuditId = EftAudit.Id)\r\n" +
            "                            inner join PayslipBank on Payslipbank.id = EftAuditEmpBank.PayslipBankId\r\n" +
            "                        ) as EftBank on EftBank.payslipbankid = payslipbank.id\r\n" +
            "\t                )\r\n" +
            "\t                left join \r\n                     (\r\n" +
            "                            select PayslipBankId, EftDate as EftNonBankDate\r\n" +
            "                            from ((EftAuditEmpNonBank)\r\n" +
            "                            inner join EftAudit on EftAuditEmpNonBank.EftAuditId = EftAudit.Id)\r\n" +
            "                            inner join PayslipBank on Payslipbank.id = EftAuditEmpNonBank.PayslipBankId\r\n" +
            "                     ) as EftCash on EftCash.payslipbankid = payslipbank.id\r\n" +
            "                )\r\n" +
            "                where PayslipPDF.Id = :pBatchId";

        /// <summary>
        /// Reads every payslip PDF of one batch with one pay advice date per payslip. The inner
        /// query groups by payslip and takes the highest EFTAuditId of each link kind, which
        /// collapses the rows the bank and EFT joins multiply. The outer IIF takes the latest
        /// EFTDate of the first present among NoBankEFTAudit, CashEFTAudit and BankEFTAudit,
        /// otherwise today. PdfData is joined back after grouping, which keeps it out of the GROUP
        /// BY. A payslip with several PDF rows in the batch returns one row per PDF. :pBatchId
        /// occurs twice, and idPayAdvicePDF holds the payslip id.
        /// </summary>
        public const string AccSqlPaySlipPdf =
            "\r\n                Select idPayAdvicePDF, qry.EmpCode, qry.AdviceNumber, qry.PeriodStart, qry.PeriodEnd, qry.PeriodId, qry.DateCreated, qry.TotalGross, qry.TotalSuper, \r\n" +
            "                iif(NoBankEFTAudit is null, \r\n" +
            "                    iif(CashEFTAudit is null, \r\n" +
            "                        iif(BankEFTAudit is null, \r\n" +
            "                        Date(), \r\n" +
            "                        (select max(EFTDate) from EFTAudit where EFTAudit.Id = BankEFTAudit)), \r\n" +
            "                            (select max(EFTDate) from EFTAudit where EFTAudit.Id = CashEFTAudit)),\r\n" +
            "                                (select max(EFTDate) from EFTAudit where EFTAudit.Id = NoBankEFTAudit)) as PayAdviceDate, qry.TotalNet, qry.TotalTax, pp.PdfData as PDFContents\r\n" +
            "                from\r\n" +
            "\r\n" +
            "                (\r\n" +
            "\r\n" +
            "\r\n" +
            "                Select PayslipPDF.Payslipid as idPayAdvicePDF, EmployeeNO as EmpCode, Payslip.PayType + 1 as AdviceNumber, PayslipPDF.PeriodStart, \r\n" +
            "\t                PayslipPDF.PeriodEnding as PeriodEnd, 1 as PeriodId, Date() as DateCreated, Gross as TotalGross, (select sum(Super) from paysliptotals where payslipid = PayslipPDF.Payslipid) as TotalSuper,\r\n" +
            "                     max(ea1.EFTAuditId) as NoBankEFTAudit, max(ea2.EFTAuditId)  as CashEFTAudit, max(EftAuditEmpBank.EFTAuditId) as BankEFTAudit,\r\n" +
            "\t                \r\n" +
            "                    Net as TotalNet, Tax as TotalTax\r\n" +
            "                from \r\n" +
            "                (\r\n" +
            "                    (\r\n" +
            "                        (\r\n" +
            "                            (\r\n" +
            "                                (\r\n" +
            "\t\t\t\t                    (\r\n" +
            "\t\t\t\t\t                    (\r\n" +
            "\t\t\t\t\t\t                    PayslipPDF\r\n" +
            "\t\t\t\t\t                    )\r\n" +
            "\t\t\t\t                    )\r\n" +
            "\t\t\t\t                    inner join Payslip on Payslip.id = PayslipPDF.PayslipId\r\n" +
            "                                )\r\n" +
            "                                left join EftAuditEmpNonBank as ea2 on payslip.id = ea2.payslipid \r\n" +
            "                            )\r\n" +
            "                            left join payslipbank on payslipbank.payslipid = payslip.id\r\n" +
            "\t                    )\r\n" +
            "\t                    left join EftAuditEmpBank on payslipbank.id = EftAuditEmpBank.payslipbankid\r\n" +
            "                    )\r\n" +
            "                    left join EftAuditEmpNonBank as ea1 on payslipbank.id = ea1.payslipbankid \r\n" +
            "                )\r\n" +
            "                where PayslipPDF.BatchId = :pBatchId\r\n" +
            "                group by PayslipPDF.Payslipid, EmployeeNO, Payslip.PayType, PeriodStart, \r\n" +
            "\t                PayslipPDF.PeriodEnding, Gross, Net, Tax\r\n" +
            "                ) as qry\r\n" +
            "                inner join PayslipPDF pp on pp.PayslipId = qry.idPayAdvicePDF\r\n" +
            "                where pp.BatchId = :pBatchId\r\n" +
            "                ";
        /// <summary>
        /// Holds a fragment that starts with UNION, so it parses only when appended after a SELECT
        /// of two compatible columns. Being an aggregate without GROUP BY, it adds a single row:
        /// the highest PayslipBankId and the latest EftDate across all non-bank EFT links.
        /// </summary>
        public const string sqltest =
            "union select max(PayslipBankId) as BankId, max(EftDate) as EftNonBankDate\r\n" +
            "        from((EftAuditEmpNonBank)\r\n" +
            "        inner join EftAudit on EftAuditEmpNonBank.EftAuditId = EftAudit.Id)\r\n" +
            "            inner join PayslipBank on Payslipbank.id = EftAuditEmpNonBank.PayslipBankId";

        /// <summary>
        /// Writes one BranelorLog row with the supplied time, parameters, error text and call type.
        /// Each execution adds a new row, so a repeated error is logged once per call.
        /// </summary>
        public const string AccSqlInsertBranelorLogsError =
            "INSERT INTO BranelorLog (BranelorLogDateTime, BranelorParams, ErrorMessage, CallType) VALUES (:branelorLogsDateTime, :branelorParams, :errorMessage, :callType)";

        /// <summary>
        /// Lists every leave type except Id 2, the same type the leave balance queries exclude,
        /// returning all columns through *.
        /// </summary>
        public const string AccSqlLeaveTypeList = "select * from leaveType where id<>2";
        /// <summary>
        /// Lists the award leave rows of awards present in todays_awards, with the highest ParentId
        /// first and columns Id, LeaveTypeId and ParentId.
        /// </summary>
        public const string AccSqlTodayAwardLeaveList =
            "SELECT a.id as Id, a.LeaveTypeId, a.ParentId\r\n" +
            "            FROM todays_awards AS ta INNER JOIN awardleave AS a ON ta.id = a.awardId \r\n" +
            "            order by a.parentId desc ";

        /// <summary>
        /// Sums the accrual rates of one award leave. The :awardId parameter is compared with
        /// awardleaveid, and the HAVING filter applies after grouping, leaving a single group. No
        /// matching rate rows gives no row rather than 0, so an empty result has to be read as
        /// zero.
        /// </summary>
        public const string AccSqlAccrualRateSum = "select sum(rate) from awardLeaveHours " +
                                                   " group by awardleaveid" +
                                                   " having awardleaveid=:awardId";

        /// <summary>
        /// Reads the MakeUpHoursAddToThisLeave flag of one awardleave row by its id. An unknown id
        /// returns no rows.
        /// </summary>
        public const string AccSqlMakeUpHours =
            "select MakeUpHoursAddToThisLeave from awardleave where id=:id";

        /// <summary>
        /// Reads long service leave entitlement settings for one employee number, with leave type
        /// fixed at 4. The joins tie the employee's award key to Award and Todays_Awards on both Id
        /// and AwardKey, and to the AwardLeave row for type 4. Because EmpLeave is joined without
        /// grouping, the settings repeat once per type-4 EmpLeave row of the employee. An employee
        /// with no such row, or whose award has no type-4 AwardLeave row, returns nothing.
        /// </summary>
        public const string AccSqlLslEntitledDate =
            "SELECT \r\n" +
            "\t            E.Id,\r\n" +
            "\t            E.EmployeeNo, \r\n" +
            "\t            E.EmploymentDate, \r\n" +
            "                E.AwardDate,\r\n" +
            "\t            EL.LeaveTypeId, \r\n" +
            "\t            AL.EntitlementPeriod, \r\n" +
            "\t            AL.EntitlementUnit,\r\n" +
            "\t            AL.EntitlementCalcDate\r\n" +
            "            FROM \r\n" +
            "\t            ((AwardLeave AS AL\r\n" +
            "\t\t            INNER JOIN Todays_Awards TA ON AL.AwardId = TA.Id) \r\n" +
            "\t\t            INNER JOIN (EmpLeave AS EL\r\n" +
            "\t\t\t\t\t\t            INNER JOIN Employee AS E ON EL.EmployeeId = E.Id) \r\n" +
            "\t\t\t\t            ON AL.LeaveTypeId = EL.LeaveTypeId) \r\n" +
            "\t\t            INNER JOIN Award AS A ON A.Id = TA.Id AND A.AwardKey = TA.AwardKey AND A.Id = AL.AwardId AND E.AwardKey = A.AwardKey\r\n" +
            "            WHERE \r\n" +
            "\t            E.EmployeeNo=:empNo AND EL.LeaveTypeId=4;                                                    \r\n" +
            "            ";

        /// <summary>
        /// Reads the type-4 accrual bands for one employee number: one row per AwardLeaveHours row
        /// of that leave type's AwardLeave under the employee's award in Todays_Awards. Each band
        /// carries DaysEmployed, CalculationType and Rate, the same inputs
        /// AccSqlEmployeeLeaveAwardTypesView uses for DailyAccrualHoursRate, together with the
        /// employment and award dates.
        /// </summary>
        public const string AccSqlLslAccrualRate =
            "SELECT \r\n" +
            "                ALH.Id,\r\n" +
            "                E.EmployeeNo, \r\n" +
            "                E.EmploymentDate, \r\n" +
            "                E.AwardDate,\r\n" +
            "                TA.AwardKey, \r\n" +
            "                ALH.DaysEmployed, \r\n" +
            "                ALH.CalculationType, \r\n" +
            "                ALH.Rate, \r\n" +
            "                AL.LeaveTypeId, \t           \r\n" +
            "                AL.EntitlementCalcDate\r\n" +
            "            FROM (AwardLeave AS AL \r\n" +
            "                INNER JOIN (Employee AS E \r\n" +
            "                INNER JOIN Todays_Awards AS TA ON E.AwardKey = TA.AwardKey) ON AL.AwardId = TA.Id) \r\n" +
            "                INNER JOIN AwardLeaveHours AS ALH ON AL.Id = ALH.AwardLeaveId\r\n" +
            "            WHERE ((E.EmployeeNo=:empNo) AND ((AL.LeaveTypeId)=4))";
    }
}
