/*
 * Holds one electronic signature, with its record, user and workstation details, either waiting in
 * the signing session or read back from the database. The constructor copies each argument into
 * the matching property and looks up the signer's full name from the User table as the object is
 * built.
 */
namespace daltaRa.ElectronicSignatures
{
    public class SignEvent
    {
        public long id { get; set; }
        public string timeStamp { get; set; }
        public ElectronicRecordType electronicRecordType { get; set; }
        public string electronicRecordId { get; set; }
        public string userName { get; set; }
        public string signatureComment { get; set; }
        public string usersFullName { get; set; }
        public string pcUser { get; set; }
        public string pcDeviceID { get; set; }
        public string pcDeviceName { get; set; }
        public string daltaRaSN { get; set; }

        public SignEvent(
            long _id,
            string _timeStamp,
            ElectronicRecordType _electronicRecordType,
            string _electronicRecordId,
            string _userName,
            string _signatureComment,
            string _pcUser,
            string _pcDeviceID,
            string _pcDeviceName,
            string _daltaRaSN)
        {
            this.id = _id;
            this.timeStamp = _timeStamp;
            this.electronicRecordType = _electronicRecordType;
            this.electronicRecordId = _electronicRecordId;
            this.userName = _userName;

            try
            {
                // The user name is put inside a quoted SQL literal after its single quotes are
                // doubled; this query runs for every SignEvent built, including each row read back
                // from the database.
                this.usersFullName = (string)daltaRa.Database.DirectAccess.RunQuery("SELECT FullName from [User] WHERE Username = '" + SigningManager.EscapeSqlLiteral(_userName) + "';");
            }
            catch
            {
                // Any exception from the query or the string cast ends up here, so for user bob
                // the full name becomes "bob (EXTERNAL USER)".
                this.usersFullName = this.userName + " (EXTERNAL USER)";
            }

            this.signatureComment = _signatureComment;
            this.pcUser = _pcUser;
            this.pcDeviceID = _pcDeviceID;
            this.pcDeviceName = _pcDeviceName;
            this.daltaRaSN = _daltaRaSN;
        }
    }
}
