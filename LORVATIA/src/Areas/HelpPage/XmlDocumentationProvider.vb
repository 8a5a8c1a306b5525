Imports System
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports System.Web.Http.Controllers
Imports System.Web.Http.Description
Imports System.Xml.XPath
Imports LORVATIA.Areas.HelpPage.ModelDescriptions

Namespace Areas.HelpPage
    ''' <summary>
    ''' A custom <see cref="T:System.Web.Http.Description.IDocumentationProvider" /> that reads the API documentation from an XML documentation file.
    ''' </summary>
    Public Class XmlDocumentationProvider
        Implements IDocumentationProvider, IModelDocumentationProvider

        ''' <summary>
        ''' Navigator over the whole documentation file, created once in the constructor and shared
        ''' by every lookup; each absolute expression below is evaluated from its root.
        ''' </summary>
        Private _documentNavigator As XPathNavigator
        ''' <summary>
        ''' XPath templates keyed by the documentation-ID prefix in the member name attribute (T:
        ''' type, M: method, P: property, F: field); {0} is filled with a name from GetTypeName or
        ''' GetMemberName, e.g. T:LORVATIA.Controllers.BookItemsController.
        ''' </summary>
        Private Const TypeExpression As String = "/doc/members/member[@name='T:{0}']"
        Private Const MethodExpression As String = "/doc/members/member[@name='M:{0}']"
        Private Const PropertyExpression As String = "/doc/members/member[@name='P:{0}']"
        Private Const FieldExpression As String = "/doc/members/member[@name='F:{0}']"
        ''' <summary>
        ''' Relative expression, evaluated against a method's member node rather than the document
        ''' root, to reach one parameter's description.
        ''' </summary>
        Private Const ParameterExpression As String = "param[@name='{0}']"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="XmlDocumentationProvider" /> class.
        ''' </summary>
        ''' <param name="documentPath">The physical path to XML document.</param>
        Public Sub New(documentPath As String)
            ' A null path is rejected here; a path that does not exist or is not well-formed XML
            ' fails inside XPathDocument instead.
            If documentPath Is Nothing Then
                Throw New ArgumentNullException("documentPath")
            End If
            ' The file is parsed fully once, so later lookups query memory and edits to the file
            ' are not seen until a new provider is built.
            Dim xpath As New XPathDocument(documentPath)
            _documentNavigator = xpath.CreateNavigator()
        End Sub

        ''' <summary>
        ''' Resolves the controller class as a T: entry and returns its trimmed summary, or Nothing
        ''' when the entry or its summary is absent.
        ''' </summary>
        Public Function GetDocumentation(controllerDescriptor As HttpControllerDescriptor) As String Implements IDocumentationProvider.GetDocumentation
            Dim typeNode As XPathNavigator = GetTypeNode(controllerDescriptor.ControllerType)
            Return GetTagValue(typeNode, "summary")
        End Function

        ''' <summary>
        ''' Uses the action method's M: entry; descriptors that are not reflected give Nothing
        ''' because GetMethodNode returns Nothing for them.
        ''' </summary>
        Public Function GetDocumentation(actionDescriptor As HttpActionDescriptor) As String Implements IDocumentationProvider.GetDocumentation
            Dim methodNode As XPathNavigator = GetMethodNode(actionDescriptor)
            Return GetTagValue(methodNode, "summary")
        End Function

        ''' <summary>
        ''' Parameter text comes from the param element under the action's M: entry, matched on the
        ''' declared parameter name, e.g. param name="bibid" for GetItems(bibid); a non-reflected
        ''' descriptor, a missing method entry or a missing param each yield Nothing.
        ''' </summary>
        Public Function GetDocumentation(parameterDescriptor As HttpParameterDescriptor) As String Implements IDocumentationProvider.GetDocumentation
            Dim reflectedParameterDescriptor As ReflectedHttpParameterDescriptor = TryCast(parameterDescriptor, ReflectedHttpParameterDescriptor)
            If reflectedParameterDescriptor IsNot Nothing Then
                Dim methodNode As XPathNavigator = GetMethodNode(reflectedParameterDescriptor.ActionDescriptor)
                If methodNode IsNot Nothing Then
                    Dim parameterName As String = reflectedParameterDescriptor.ParameterInfo.Name
                    Dim parameterNode As XPathNavigator = methodNode.SelectSingleNode(String.Format(CultureInfo.InvariantCulture, ParameterExpression, parameterName))
                    If parameterNode IsNot Nothing Then
                        Return parameterNode.Value.Trim()
                    End If
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Same method lookup as the action summary, but reads the returns element instead.
        ''' </summary>
        Public Function GetResponseDocumentation(actionDescriptor As HttpActionDescriptor) As String Implements IDocumentationProvider.GetResponseDocumentation
            Dim methodNode As XPathNavigator = GetMethodNode(actionDescriptor)
            Return GetTagValue(methodNode, "returns")
        End Function

        ''' <summary>
        ''' Fields map to F: and every other member kind to P:, named as declaring type plus member
        ''' name; because DeclaringType is used, an inherited member resolves to the entry of the
        ''' type that declares it.
        ''' </summary>
        Public Function GetDocumentation(member As MemberInfo) As String Implements IModelDocumentationProvider.GetDocumentation
            Dim memberName As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", GetTypeName(member.DeclaringType), member.Name)
            Dim expression As String = If(member.MemberType = MemberTypes.Field, FieldExpression, PropertyExpression)
            Dim selectExpression As String = String.Format(CultureInfo.InvariantCulture, expression, memberName)
            Dim propertyNode As XPathNavigator = _documentNavigator.SelectSingleNode(selectExpression)
            Return GetTagValue(propertyNode, "summary")
        End Function

        Public Function GetDocumentation(type As Type) As String Implements IModelDocumentationProvider.GetDocumentation
            Dim typeNode As XPathNavigator = GetTypeNode(type)
            Return GetTagValue(typeNode, "summary")
        End Function

        ''' <summary>
        ''' Only ReflectedHttpActionDescriptor exposes the MethodInfo needed to build the M:
        ''' identifier.
        ''' </summary>
        Private Function GetMethodNode(actionDescriptor As HttpActionDescriptor) As XPathNavigator
            Dim reflectedActionDescriptor As ReflectedHttpActionDescriptor = TryCast(actionDescriptor, ReflectedHttpActionDescriptor)
            If reflectedActionDescriptor IsNot Nothing Then
                Dim selectExpression As String = String.Format(CultureInfo.InvariantCulture, MethodExpression, GetMemberName(reflectedActionDescriptor.MethodInfo))
                Return _documentNavigator.SelectSingleNode(selectExpression)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the method ID: declaring type, method name and, only when there are parameters,
        ''' their type names comma-joined in parentheses; GetBookRelated(String, Integer) becomes
        ''' LORVATIA.Controllers.BookItemsController.GetBookRelated(System.String,System.Int32),
        ''' while a parameterless method gets no parentheses.
        ''' </summary>
        Private Shared Function GetMemberName(method As MethodInfo) As String
            Dim name As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", GetTypeName(method.DeclaringType), method.Name)
            Dim parameters As ParameterInfo() = method.GetParameters()
            If parameters.Length <> 0 Then
                Dim parameterTypeNames As String() = parameters.Select(Function(param) GetTypeName(param.ParameterType)).ToArray()
                name += String.Format(CultureInfo.InvariantCulture, "({0})", String.Join(",", parameterTypeNames))
            End If

            Return name
        End Function

        ''' <summary>
        ''' A bare tag name selects among the children of parentNode and the first match wins; Trim
        ''' drops the indentation whitespace around the text, and a null parent or missing tag gives
        ''' Nothing, which callers return unchanged.
        ''' </summary>
        Private Shared Function GetTagValue(parentNode As XPathNavigator, tagName As String) As String
            If parentNode IsNot Nothing Then
                Dim node As XPathNavigator = parentNode.SelectSingleNode(tagName)
                If node IsNot Nothing Then
                    Return node.Value.Trim()
                End If
            End If

            Return Nothing
        End Function

        Private Function GetTypeNode(type As Type) As XPathNavigator
            Dim controllerTypeName As String = GetTypeName(type)
            Dim selectExpression As String = String.Format(CultureInfo.InvariantCulture, TypeExpression, controllerTypeName)
            Return _documentNavigator.SelectSingleNode(selectExpression)
        End Function

        ''' <summary>
        ''' Produces the type name used inside documentation IDs, e.g. List(Of String) becomes
        ''' System.Collections.Generic.List{System.String}.
        ''' </summary>
        Private Shared Function GetTypeName(type As Type) As String
            Dim name As String = type.FullName
            If type.IsGenericType Then
                ' Format the generic type name to something like: GenericOuter{GenericInner}
                Dim genericType As Type = type.GetGenericTypeDefinition()
                ' The arguments come from the constructed type, while the base name comes from its
                ' generic definition, whose FullName carries the backtick arity suffix.
                Dim genericArguments As Type() = type.GetGenericArguments()
                Dim genericTypeName As String = genericType.FullName

                ' Trim the generic parameter counts from the name
                genericTypeName = genericTypeName.Substring(0, genericTypeName.IndexOf("`"c))
                ' Each argument goes through this same function, so generic or nested arguments
                ' are converted by their own recursive call.
                Dim argumentTypeNames As String() = genericArguments.Select(Function(t) GetTypeName(t)).ToArray()
                ' Doubled braces in the format string emit literal { and }.
                name = String.Format(CultureInfo.InvariantCulture, "{0}{{{1}}}", genericTypeName, String.Join(",", argumentTypeNames))
            End If
            ' Only the type itself is tested here; nested argument types were already converted in
            ' their recursive calls.
            If type.IsNested Then
                ' Changing the nested type name from OuterType+InnerType to OuterType.InnerType to match the XML documentation
                name = name.Replace("+", ".")
            End If

            Return name
        End Function
    End Class
End Namespace
