using System;
using System.Runtime.Serialization;

namespace ComponentPro.Licensing.Telnet
{
	/// <summary>
	/// Represents a license exception.
	/// </summary>
	[Serializable]
	public class UltimateLicenseException : Exception, ISerializable
	{
		/// <summary>
		/// Product name held as an internal constant; the status messages below spell the product
		/// name out in their own text.
		/// </summary>
		internal const string ProductName = "UltimateTelnet";

		/// <summary>
		/// Carried across serialization as an int under the key "Status"; GetObjectData and the
		/// deserializing constructor must use the same key and type.
		/// </summary>
		private UltimateLicenseExceptionStatus status;

		/// <summary>
		/// Constructs a new instance of the <see cref="UltimateLicenseException"/> class.
		/// </summary>
		/// <param name="message">A string that describes the error.</param>
		public UltimateLicenseException(String message)
			: base(message)
		{
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="UltimateLicenseException"/> class.
		/// </summary>
		/// <param name="info">
		/// The <see cref="SerializationInfo"/> that holds the serialized object data about the exception being thrown.
		/// </param>
		/// <param name="context">
		/// The <see cref="StreamingContext"/> that contains contextual information about the source or 
		/// destination.
		/// </param>
		protected UltimateLicenseException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}
			// Reads back what GetObjectData wrote; if the key is renamed on only one side,
			// GetInt32 throws a SerializationException while the exception is being rebuilt.
			status = (UltimateLicenseExceptionStatus) info.GetInt32("Status");
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="UltimateLicenseException"/> class.
		/// </summary>
		/// <param name="message">A string that describes the error.</param>
		/// <param name="innerException">The exception that is the cause of the current exception.</param>
		public UltimateLicenseException(String message, Exception innerException)
			: base(message, innerException)
		{
		}

		internal UltimateLicenseException(UltimateLicenseExceptionStatus status)
			: base(GetStatusMessage(status))
		{
		}

		internal UltimateLicenseException(UltimateLicenseExceptionStatus status, Exception innerException)
			: base(GetStatusMessage(status), innerException)
		{
		}

		/// <summary>
		/// Maps each known status to its user-facing message. Any other value returns null, and
		/// Exception then falls back to its default message.
		/// </summary>
		private static String GetStatusMessage(UltimateLicenseExceptionStatus status)
		{
			switch (status)
			{
				case UltimateLicenseExceptionStatus.InvalidKey:
					return "The license key is invalid or has been deactivated. Please contact ComponentPro Sales Team at sales@vendor.example.";
				case UltimateLicenseExceptionStatus.InvalidDate:
					return "Invalid trial period. Your UltimateTelnet assemblies are malformed or your local time is not correct. Please contact ComponentPro Sales Team at sales@vendor.example.";
				case UltimateLicenseExceptionStatus.LicenseExpired:
					return "Your trial UltimateTelnet is expired. Please contact ComponentPro Sales Team at sales@vendor.example.";
			}
			return null;
		}

		/// <summary>
		/// Gets serialization information with all of the data needed to recreate an instance of this exception.
		/// </summary>
		/// <param name="info">
		/// The <see cref="SerializationInfo"/> that holds the serialized object data about the exception being thrown.
		/// </param>
		/// <param name="context">
		/// The <see cref="StreamingContext"/> that contains contextual information about the source or destination.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="info"/> parameter is <b>null</b>.
		/// </exception>
		[System.Security.SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}
			// The base data is written too, so the base(info, context) call on the deserializing
			// side can restore the message and inner exception.
			base.GetObjectData(info, context);
			// Stored as an int to match the GetInt32 read in the deserializing constructor.
			info.AddValue("Status", (int) status, typeof(int));
		}

		/// <summary>
		/// Gets or sets the license exception's status.
		/// </summary>
		public UltimateLicenseExceptionStatus Status
		{
			get
			{
				return status;
			}
			set
			{
				status = value;
			}
		}
	}
}
