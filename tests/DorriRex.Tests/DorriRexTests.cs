using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text.RegularExpressions;
using DorriRex;
using DorriRex.Controllers;
using DorriRex.Utils;
using FluentNHibernate.Cfg;
using FluentNHibernate.Cfg.Db;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SuperChoice;
using WebApiViewModels.Utils;
using Xunit;

namespace DorriRex.Tests
{
    public class DorriRexTests
    {
        static int ClosedPort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        // Every Meridian lodgement run starts with the controllers' Helper.CreatePayrollSession: all
        // mappings and SQL resources must load, so the build only fails when it opens the connection.
        [Fact]
        public void PayrollSessionFactoryGetsPastMappingsAndFailsOnlyAtTheConnection()
        {
            var ctx = new MeridianDbContext { PayrollServerName = "127.0.0.1," + ClosedPort(), PayrollDatabaseName = "Meridian", PayrollUserName = "sa", PayrollPassword = "pw" };
            var ex = Assert.ThrowsAny<Exception>(() => new SbrController(ctx));
            var chain = new List<Exception>();
            for (var e = ex; e != null; e = e.InnerException) chain.Add(e);
            Assert.DoesNotContain(chain, e => e is System.Resources.MissingManifestResourceException || e is NHibernate.MappingException);
            Assert.Contains(chain, e => e is System.Data.SqlClient.SqlException);
        }

        // The subselect maps read their columns from the resource scripts: each script must return
        // every column its mapping reads, and no job script may be empty.
        [Fact]
        public void EveryResourceScriptReturnsTheColumnsItsMappingReads()
        {
            var cfg = Fluently.Configure().Database(MsSqlConfiguration.MsSql2005.ConnectionString("Server=127.0.0.1"))
                .Mappings(m => m.FluentMappings.AddFromAssemblyOf<MeridianDbContext>().Conventions.AddFromAssemblyOf<MeridianDbContext>())
                .BuildConfiguration();
            int checkedMaps = 0;
            foreach (var pc in cfg.ClassMappings.Where(p => p.Table.IsSubselect))
            {
                var select = pc.Table.Subselect;
                var selectList = select.Substring(0, select.IndexOf("\nFROM ", StringComparison.Ordinal));
                var returned = new HashSet<string>(selectList.Split('\n').Skip(1)
                    .Select(l => Regex.Match(l.Trim().TrimEnd(','), @"(?:\bAS\s+|\.)(\w+)$").Groups[1].Value));
                var mapped = pc.Identifier.ColumnIterator.Concat(pc.PropertyIterator.SelectMany(p => p.ColumnIterator)).Select(c => c.Text);
                Assert.Empty(mapped.Where(c => !returned.Contains(c)).Select(c => pc.MappedClass.Name + "." + c));
                checkedMaps++;
            }
            Assert.NotEqual(0, checkedMaps);
            Assert.Contains(":piStp2PayEvntEmpIncomeStreamID", ResourceHelper.PvAPIPayEvnt0004EmpAllowanceItem);
            Assert.Contains(":piRow", ResourceHelper.PvAPIPayEvnt0003EmpByLocation);
        }

        static SbrEnums.SbrHeaderStatus MapSuperChoiceStatus(messageStatus s)
        {
            var m = typeof(SuperChoiceController).GetMethod("MapSuperChoiceStatusToSageSbrHeaderStatus", BindingFlags.NonPublic | BindingFlags.Instance);
            return (SbrEnums.SbrHeaderStatus)m.Invoke(new SuperChoiceController0004(new MeridianDbContext()), new object[] { s });
        }

        static bool PolledBySuperChoiceWorkflow(SbrEnums.SbrHeaderStatus s) =>
            s == SbrEnums.SbrHeaderStatus.InProcess || s == SbrEnums.SbrHeaderStatus.PendingResponse;

        // A lodgement saves the gateway's status on the header; a poll picks up only
        // InProcess/PendingResponse. A message still on its way must be polled again, a final
        // outcome must not.
        [Theory]
        [InlineData(messageStatus.OUTBOUND_MESSAGE_START, true)]
        [InlineData(messageStatus.TESTING_OUTBOUND_MESSAGE_START, true)]
        [InlineData(messageStatus.OUTBOUND_MESSAGE_END, true)]
        [InlineData(messageStatus.OUTBOUND_MESSAGE_WARNING, true)]
        [InlineData(messageStatus.INBOUND_MESSAGE_START, true)]
        [InlineData(messageStatus.OUTBOUND_MESSAGE_FAILED, false)]
        [InlineData(messageStatus.OUTBOUND_MESSAGE_NEW, false)]
        [InlineData(messageStatus.TESTING_OUTBOUND_MESSAGE_NEW, false)]
        [InlineData(messageStatus.INBOUND_MESSAGE_END, false)]
        public void SuperChoiceStatusIsPolledOnlyWhileTheAnswerIsOutstanding(messageStatus status, bool polled)
        {
            Assert.Equal(polled, PolledBySuperChoiceWorkflow(MapSuperChoiceStatus(status)));
        }

        // Exporting to a file marks the header exported through the same status map.
        [Fact]
        public void ExportedPayloadMarksTheHeaderExported()
        {
            Assert.Equal(SbrEnums.SbrHeaderStatus.PayEvntExported, MapSuperChoiceStatus(messageStatus.EXPORTED_FOR_SUBMISSION));
        }

        // The messages saved on the pay event rows (after a lodgement or a poll, 0003 and 0004) are cleaned this way.
        [Fact]
        public void SuperChoiceErrorTextIsCleanedBeforeItIsSaved()
        {
            var c = new SuperChoiceController0004(new MeridianDbContext());
            Assert.Equal("Value 'x' is not valid", c.ParseSuperChoiceErrorMessage("cvc-type.3.1.3: Value &apos;x&apos; is not valid"));
            Assert.Equal("<tns:Payer> \"A\" & B", c.ParseSuperChoiceErrorMessage(" &lt;tns:Payer&gt; q1:&quot;A&quot; &amp; B "));
            Assert.Equal("Outbound Message Failed", c.ToTitleCase("OUTBOUND_MESSAGE_FAILED"));
        }

        // PAYEVNT and PAYEVNTEMP 0002 messages: a foreign resident's gross, foreign tax and withholding, the super
        // guarantee and the payer's declaration each come from their own field of the view.
        [Fact]
        public void PayEvent0002MessagesTakeEachValueFromItsOwnField()
        {
            var view = new PayEvnt0002EmpView { PayeeGrossPaymentsForeignEmployment = 1000m, PayeeForeignEmploymentIncomeForeignTaxPaid = 50m, PayeeTotalFeiPaygwAmount = 300m, SuperGuaranteeAmount = 95m };
            var paid = PayEvnt0002Controller.GeneratePayEvntEmpPayloadDb(view, new List<PayEvnt0002EmpEtpView>(), new List<PayEvnt0002EmpAllowanceItemView>(), new List<PayEvnt0002EmpDeductionItemView>())
                .Payee.RemunerationIncomeTaxPayAsYouGoWithholding;
            Assert.Equal("1000|50|300|95", $"{paid.PaymentToForeignResident.GrossA}|{paid.PaymentToForeignResident.ForeignWithholdingA}|{paid.PaymentToForeignResident.TaxWithheldA}|{paid.SuperannuationContribution.EmployerContributionsSuperannuationGuaranteeA}");
            var declaration = PayEvnt0002Controller.GeneratePayEvntPayloadDb(new PayEvnt0002View { RpPayerDeclarerIdentifier = "Jo Payer", RpPayerDeclarationDate = new DateTime(2024, 7, 12) }).Rp.Declaration;
            Assert.Equal("Jo Payer|2024-07-12|False", $"{declaration.SignatoryIdentifierT}|{declaration.SignatureD:yyyy-MM-dd}|{declaration.StatementAcceptedI}");
        }
    }
}
