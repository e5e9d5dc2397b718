using OneTimeDownload.Tests;
using Xunit;

namespace OtdMailerC.Tests
{
	/// <summary>
	/// The C# mailer goes through the same checks as the Visual Basic one.
	/// </summary>
	public class MailerTests
	{
		[Fact]
		public void AddAddsATypedAddressOnce()
		{
			FormDriver.AssertAddAddsATypedAddressOnce(new OtdMailer_C.Form1());
		}

		[Fact]
		public void SendMailMailsEachNewAddressItsLink()
		{
			FormDriver.AssertSendMailMailsEachNewAddressItsLink(new OtdMailer_C.Form1(), "http://OneTimeDownload.example/");
		}

		[Fact]
		public void SendMailGoesOnPastAFailureAndWantsAMessageFile()
		{
			FormDriver.AssertSendMailGoesOnPastAFailureAndWantsAMessageFile(new OtdMailer_C.Form1());
		}
	}
}
