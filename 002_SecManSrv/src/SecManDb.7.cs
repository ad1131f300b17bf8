using System.DirectoryServices.AccountManagement;
using System.Data.SqlClient;
namespace SecManSrv
{
    partial class SecManDb
    {
    }
}
