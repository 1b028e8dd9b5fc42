/*
 * Holds a subject, message body and recipient address for one email.
 */
namespace RaldaLiaPrototypes
{
    public class EmailEventArgs
    {
       public string Subject { get; set; }
       public string MessageBody {  get; set; }
       public string ToAddess {  get; set; }
    }
}
