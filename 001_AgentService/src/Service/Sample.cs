/*
 * Exposes the item list held by the model's shared Sample instance as a REST resource under
 * /sample: GET lists all items or reads one, POST appends, PUT replaces and DELETE removes. Routes
 * taking {index} first parse it as an int and answer 400 if that fails. The model's exceptions
 * become status codes: ArgumentOutOfRangeException gives 404 and ArgumentNullException gives 400.
 * Successful writes answer 204 with no body.
 */
using Agent_Service.Model;
using Nancy;
using Nancy.ModelBinding;

namespace Agent_Service.Service
{
    public class Sample : NancyModule
    {
        public Sample()
            : base("/sample")
        {
            // Fetched once per module construction and captured by every route lambda, so item
            // state lives in the model instance, not in this module.
            Agent_Service.Model.Sample sampleItems = Agent_Service.Model.Sample.GetInstance();
            

            this.Get["/"] = (_) =>
            {
                var items = sampleItems.GetItems();

                // The count is sent beside the list, e.g. {"count":2,"items":[...]} for two items.
                var body = new System.Collections.Generic.Dictionary<string, object> { { "count", items.Count }, { "items", items } };

                return this.Response.AsJson(body, HttpStatusCode.OK);
            };


            this.Get["/{index}"] = (parameters) =>
            {
                int index;
                // A non-numeric segment such as /sample/abc returns 400 before the model is
                // touched.
                if (!int.TryParse(parameters.index, out index)) return new ResponseWithHeader(HttpStatusCode.BadRequest);

                string item = null;
                try
                {
                    // Only out-of-range errors are mapped to 404; any other exception propagates.
                    item = sampleItems.GetItem(index);
                }
                catch (System.ArgumentOutOfRangeException)
                {
                    return new ResponseWithHeader(HttpStatusCode.NotFound);
                }

                var body = new System.Collections.Generic.Dictionary<string, string> { { "item", item } };

                return this.Response.AsJson(body, HttpStatusCode.OK);
            };
            

            this.Post["/"] = (_) =>
            {
                // Fills item from the request body; a missing field leaves it null.
                var model = this.Bind<RequestBodyModel>();

                try
                {
                    sampleItems.AddItem(model.item);
                }
                catch (System.ArgumentNullException)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };


            this.Put["/{index}"] = (parameters) =>
            {
                int index;
                if (!int.TryParse(parameters.index, out index)) return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // The body is bound only after the index parses, so a bad index returns 400
                // without reading it.
                var model = this.Bind<RequestBodyModel>();

                try
                {
                    sampleItems.UpdateItem(index, model.item);
                }
                catch (System.ArgumentOutOfRangeException)
                {
                    return new ResponseWithHeader(HttpStatusCode.NotFound);
                }
                catch (System.ArgumentNullException)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };


            this.Delete["/{index}"] = (parameters) =>
            {
                int index;
                if (!int.TryParse(parameters.index, out index)) return new ResponseWithHeader(HttpStatusCode.BadRequest);

                try
                {
                    sampleItems.DeleteItem(index);
                }
                catch (System.ArgumentOutOfRangeException)
                {
                    return new ResponseWithHeader(HttpStatusCode.NotFound);
                }

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };

            // Runs after every route is registered, marking this component in the shared config
            // table.
            Agent_Service.Config.ComponentList["Sample"] = true;
        }
    }

    /// <summary>
    /// Binding target whose lowercase property name matches the body key item.
    /// </summary>
    public class RequestBodyModel
    {
        public string item { get; set; }
    }
}
