using System;
using System.Web;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // The validation page a message's recipient opens: id = <EdgeQueue RecordNo>-<base64 MD5 of the UID without brackets>.
    public class ValidateTests
    {
        public ValidateTests() { Reset(); }

        private static string Waiting()
        {
            Exec("EdgeQueue", "INSERT INTO EdgeQueue(AccountID,Source,UID,DateAdded,MessageDate,ValidateActionID,ValidateInputFieldsXML,ValidateConfirmationMessage," +
                "ValidateExpires,Processed,Mime) VALUES ('A1','Mail','<v1@example.com>','2026-12-01 10:00:00','2026-12-01 10:00:00','V1','','Please confirm order 5'," +
                "'2036-12-01 00:00:00',1,'Subject: Order 5')");
            return Scalar("EdgeQueue", "SELECT max(RecordNo) FROM EdgeQueue") + "-" + HttpUtility.UrlEncode(Hash("v1@example.com"));
        }

        [Fact]
        public void AcceptQueuesTheMessageWithTheSurveyFields()
        {
            var b = new Browser();
            var page = b.Get("/validate.aspx?id=" + Waiting() + "&x-qty=7");
            Assert.Contains("Please confirm order 5", page);
            Assert.Contains("value=\"Accept\"", page);
            Assert.Contains("Validation complete. Thank you for validating the message. You accepted the message.", b.Post("btnSubmit", "Accept"));
            Assert.Equal(0L, Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue"));
            Assert.Equal("<InputFields><Field><Name>Qty</Name><Value>7</Value><AssignTo>Quantity</AssignTo></Field></InputFields>",
                Scalar("EdgeQueue", "SELECT ValidateInputFieldsXML FROM EdgeQueue"));
        }

        [Fact]
        public void RejectMarksTheMessageRejected()
        {
            var b = new Browser();
            b.Get("/validate.aspx?id=" + Waiting());
            Assert.Contains("You did not accept the message.", b.Post("btnReject", "Do Not Accept"));
            Assert.Equal(200L, Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue"));
            Assert.Equal("2001-01-01 01:00:00", Convert.ToDateTime(Scalar("EdgeQueue", "SELECT ValidateExpires FROM EdgeQueue")).ToString("yyyy-MM-dd HH:mm:ss"));
        }

        [Fact]
        public void WrongIdsAreTurnedAway()
        {
            var id = Waiting();
            Assert.Contains("Message does not exist or is not waiting for validation.", Get("validate.aspx?id=" + id.Split('-')[0] + "-" + HttpUtility.UrlEncode(Hash("other"))));
            Assert.Contains("No Message ID", Get("validate.aspx"));
            Assert.Contains("Validation Response Page Test Successful.", Get("validate.aspx?id=test"));
            Assert.Equal(1L, Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue"));
        }
    }
}
