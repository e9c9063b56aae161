using System.Linq;
using System.Web.Http.ModelBinding;
using Newtonsoft.Json;

namespace CalneZo
{
    /// <summary>Body of a 400 answer, as BadRequest(message) or BadRequest(ModelState) writes it.</summary>
    public class BadRequestResult
    {
        public string message;
    }

    /// <summary>Body of a 500 answer.</summary>
    public class InternalServerResult
    {
        public string message;
    }

    /// <summary>Body of a CSC API error: the error code and its description.</summary>
    public class BadRequestResultForCSCAPI
    {
        [ForceLowerCase(false)]
        public cscerrortype error;
        [ForceLowerCase(false)]
        public string error_description;

        public BadRequestResultForCSCAPI(cscerrortype type, string description)
        {
            error = type;
            error_description = description;
        }

        public BadRequestResultForCSCAPI(cscerrortype type, ModelStateDictionary modelState)
            : this(type, string.Join(" ", modelState.Where(m => m.Value.Errors.Count > 0)
                .Select(m => m.Key + ": " + string.Join(", ", m.Value.Errors.Select(e => string.IsNullOrEmpty(e.ErrorMessage) ? e.Exception?.Message : e.ErrorMessage)))))
        {
        }
    }
}
