/*
 * Three service names with implicit values 0, 1 and 2 in declaration order.
 */
namespace CalneZo.Requests.Common
{
    public enum WebServiceName
    {
        Signature,
        Supervision,
        File
    }
}
