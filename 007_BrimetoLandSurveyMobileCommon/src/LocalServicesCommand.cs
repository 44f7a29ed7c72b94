namespace Brimeto.LandSurveyMobile.Common
{
    public class LocalServicesCommand : QueryCommand
    {

      public SurveyLocalServiceQuery Query { get; private set; }
      public QueryResult Result { get; set; }
      public string Mode { get; private set; }

      public LocalServicesCommand(SurveyLocalServiceQuery query, string mode)
      {
        Query = query;
        // Result holds an empty status until Start replaces it.
        Result = new QueryResult(string.Empty);
        Mode = mode;
      }

      public void Start()
      {
          // The assembly name can be used by CE to determine if
          //  the assembly is within our certificate's scope.
          System.Reflection.Assembly e = System.Reflection.Assembly.GetExecutingAssembly();
          Query["Assembly"] = e.FullName;
          // Any failed query is reported as "Unauthorized", whatever the cause. Only a successful
          // query copies the reply fields.
          if (Query.RunQuery())
          {
              Result = new QueryResult(Query, Mode);
          }
          else
          {
              Result = new QueryResult("Unauthorized");
          }
      }

    }
}
