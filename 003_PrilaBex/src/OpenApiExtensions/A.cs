using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNetCore.OpenApi;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.OpenApi;


#nullable enable

namespace OpenApiExtensions
{
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.AspNetCore.OpenApi.SourceGenerators, Version=10.0.8.0, Culture=neutral, PublicKeyToken=adb9793829ddae60", "10.0.8.0")]
    internal class OperationDocTransformer : IOpenApiOperationTransformer
    {
        public Task TransformAsync(OpenApiOperation operation, OpenApiOperationTransformerContext context, CancellationToken cancellationToken)
        {
            var methodInfo = (context.Description.ActionDescriptor as Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor)?.MethodInfo ?? 
                context.Description.ActionDescriptor.EndpointMetadata.OfType<MethodInfo>().SingleOrDefault();
            if (methodInfo == null)
            {
                return Task.CompletedTask;
            }
            if (EndpointDocumentation.Cache.TryGetValue(DocIdExtensions.StripReturnType(DocIdExtensions.GetMethodDocId(methodInfo)), out var memberComment))
            {
                if (memberComment.Summary is string summary)
                {
                    operation.Summary = summary;
                }
                if (memberComment.Description is string description)
                {
                    operation.Description = description;
                }
                if (memberComment.Remarks is string remarks)
                {
                    operation.Description = remarks;
                }
                if (memberComment.Parameters is { Count: > 0 })
                {
                    foreach (var parameterComment in memberComment.Parameters)
                    {
                        var parameter = methodInfo.GetParameters().SingleOrDefault(p => p.Name == parameterComment.Name);
                        if (operation.Parameters?.SingleOrDefault(p => p.Name == parameterComment.Name) is { } operationParameter)
                        {
                            var operationParameterValue = GetOpenApiParameter(operationParameter);
                            operationParameterValue.Description = parameterComment.Description;
                            if (parameterComment.Example is string example)
                            {
                                operationParameterValue.Example = example.ToJsonNode();
                            }
                            operationParameterValue.Deprecated = parameterComment.Deprecated;
                        }
                        else if (operation.RequestBody is { } requestBody)
                        {
                            requestBody.Description = parameterComment.Description;
                            if (parameterComment.Example is string example)
                            {
                                if (requestBody?.Content?.Values is IEnumerable<OpenApiMediaType> mediaTypes)
                                {
                                    foreach (var mediaType in mediaTypes)
                                    {
                                        mediaType.Example = example.ToJsonNode();
                                    }
                                }
                            }
                        }
                    }
                }
                if (memberComment.Returns is string returns)
                {
                    if (operation.Responses is { Count: 1 })
                    {
                        operation.Responses.First().Value.Description = returns;
                    }
                }
                if (memberComment.Responses is { Count: > 0 } && operation.Responses is { Count: > 0 })
                {
                    foreach (var response in operation.Responses)
                    {
                        var responseComment = memberComment.Responses.SingleOrDefault(r => r.Code == response.Key);
                        if (responseComment is not null)
                        {
                            response.Value.Description = responseComment.Description;
                        }
                    }
                }
            }
            foreach (var parameterDescription in context.Description.ParameterDescriptions)
            {
                if (parameterDescription.ModelMetadata is { MetadataKind: Microsoft.AspNetCore.Mvc.ModelBinding.Metadata.ModelMetadataKind.Property } metadata &&
                    metadata.ContainerType is Type containerType && metadata.PropertyName is string propertyName)
                {
                    var memberName = DocIdExtensions.GetPropertyDocIdByName(containerType, propertyName);
                    if (!EndpointDocumentation.Cache.TryGetValue(DocIdExtensions.StripReturnType(memberName), out var paramComment))
                    {
                        continue;
                    }
                    var parameter = operation.Parameters?.SingleOrDefault(p => p.Name == metadata.Name);
                    var description = paramComment.Summary;
                    if (!string.IsNullOrEmpty(description) && !string.IsNullOrEmpty(paramComment.Value))
                    {
                        description = $"{description}\n{paramComment.Value}";
                    }
                    else if (string.IsNullOrEmpty(description))
                    {
                        description = paramComment.Value;
                    }
                    if (parameter is null)
                    {
                        if (operation.RequestBody is not null)
                        {
                            operation.RequestBody.Description = description;
                            var paramCommentValue = paramComment.Examples?.FirstOrDefault();
                            if (paramCommentValue is not null)
                            {
                                if (operation.RequestBody.Content?.Values is IEnumerable<OpenApiMediaType> mediaTypes)
                                {
                                    var example = paramCommentValue.ToJsonNode();
                                    foreach (var mediaType in mediaTypes)
                                    {
                                        mediaType.Example = example;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        var openApiParameter = GetOpenApiParameter(parameter);
                        if (openApiParameter is not null)
                        {
                            openApiParameter.Description = description;
                            var paramCommentValue = paramComment.Examples?.FirstOrDefault();
                            if (paramCommentValue is not null)
                            {
                                openApiParameter.Example = paramCommentValue.ToJsonNode();
                            }
                        }
                    }
                }
            }
            return Task.CompletedTask;
        }
        private static OpenApiParameter GetOpenApiParameter(IOpenApiParameter openApiParameter)
        {
            if (openApiParameter is OpenApiParameterReference openApiParameterReference)
            {
                if (openApiParameterReference.Target is OpenApiParameter targetParameter)
                {
                    return targetParameter;
                }
                throw new InvalidOperationException("The input schema must be an OpenApiParameter or OpenApiParameterReference.");
            }
            if (openApiParameter is OpenApiParameter parameter)
            {
                return parameter;
            }
            throw new InvalidOperationException("The input schema must be an OpenApiParameter or OpenApiParameterReference.");
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("Microsoft.AspNetCore.OpenApi.SourceGenerators, Version=10.0.8.0, Culture=neutral, PublicKeyToken=adb9793829ddae60", "10.0.8.0")]
    internal class SchemaDocTransformer : IOpenApiSchemaTransformer
    {
        public Task TransformAsync(OpenApiSchema schema, OpenApiSchemaTransformerContext context, CancellationToken cancellationToken)
        {
            if (EndpointDocumentation.Cache.TryGetValue(DocIdExtensions.StripReturnType(DocIdExtensions.GetTypeDocId(context.JsonTypeInfo.Type)), out var comment))
            {
                schema.Description = comment.Summary;
                var example = comment.Examples?.FirstOrDefault();
                if (example != null)
                {
                    schema.Example = example.ToJsonNode();
                }
            }
            if (context.JsonPropertyInfo is null)
            {
                return Task.CompletedTask;
            }
            if (context.JsonPropertyInfo.AttributeProvider is not PropertyInfo propertyInfo)
            {
                return Task.CompletedTask;
            }
            if (!EndpointDocumentation.Cache.TryGetValue(DocIdExtensions.StripReturnType(DocIdExtensions.GetPropertyDocId(propertyInfo)), out var propertyComment))
            {
                return Task.CompletedTask;
            }
            var propertyDescription = propertyComment.Summary;
            if (!string.IsNullOrEmpty(propertyDescription) && !string.IsNullOrEmpty(propertyComment.Value))
            {
                propertyDescription = $"{propertyDescription}\n{propertyComment.Value}";
            }
            else if (string.IsNullOrEmpty(propertyDescription))
            {
                propertyDescription = propertyComment.Value;
            }
            if (schema.Metadata == null || !schema.Metadata.TryGetValue("x-schema-id", out object? referenceId) || string.IsNullOrEmpty(referenceId as string))
            {
                schema.Description = propertyDescription;
                var propertyValue = propertyComment.Examples?.FirstOrDefault();
                if (propertyValue != null)
                {
                    schema.Example = propertyValue.ToJsonNode();
                }
                return Task.CompletedTask;
            }
            if (!string.IsNullOrEmpty(propertyDescription))
            {
                schema.Metadata["x-ref-description"] = propertyDescription;
            }
            var xRefPropertyValue = propertyComment.Examples?.FirstOrDefault();
            if (xRefPropertyValue != null)
            {
                schema.Metadata["x-ref-example"] = xRefPropertyValue.ToJsonNode()!;
            }
            return Task.CompletedTask;
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("Microsoft.AspNetCore.OpenApi.SourceGenerators, Version=10.0.8.0, Culture=neutral, PublicKeyToken=adb9793829ddae60", "10.0.8.0")]
    internal static class JsonNodeExtensions
    {
        public static JsonNode? ToJsonNode(this string? str)
        {
            if (str is null)
            {
                return null;
            }
            try
            {
                return JsonNode.Parse(str);
            }
            catch (JsonException)
            {
                try
                {
                    return JsonNode.Parse($"\"{str.Replace("\"", "\\\"")}\"");
                }
                catch (JsonException)
                {
                    return null;
                }
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("Microsoft.AspNetCore.OpenApi.SourceGenerators, Version=10.0.8.0, Culture=neutral, PublicKeyToken=adb9793829ddae60", "10.0.8.0")]
    internal static class ServiceCollectionOpenApiExtensions
    {
        [SourceMetadata(1, "")]
        public static IServiceCollection AddOpenApiWithTransformers(this IServiceCollection services, string documentName, Action<Microsoft.AspNetCore.OpenApi.OpenApiOptions> configureOptions)
        {
            return services.AddOpenApi(documentName, options =>
            {
                options.AddSchemaTransformer(new SchemaDocTransformer());
                options.AddOperationTransformer(new OperationDocTransformer());
                configureOptions(options);
            });
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("Microsoft.AspNetCore.OpenApi.SourceGenerators, Version=10.0.8.0, Culture=neutral, PublicKeyToken=adb9793829ddae60", "10.0.8.0")]
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    internal sealed class SourceMetadataAttribute(int version, string transformerId) : Attribute
    {
    }
}
