Option Strict On
Option Explicit On
Option Infer Off

Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Protocols
Imports ComponentSpace.SAML2.Bindings
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated

Namespace Authentication.Federated.SAML.SingleLogout

''' -----------------------------------------------------------------------------
''' Project	 : WebApp
''' Class	 : LogoutRequestGenerator
''' <summary>
''' SAML single-logout request generator.  Does not do any actual authentication
''' </summary>
''' -----------------------------------------------------------------------------
Public Class LogoutRequestGenerator
	Protected m_globals As SILGlobals
	Protected m_sp As SPInformation
	Protected m_idp As IdPInformation
	Protected m_nameidxml As XmlElement
	Protected m_sessionindex As String
	Protected m_isprincipal As Boolean

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Required class initializer
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal siGlobs As SILGlobals, ByVal IdPID As String, ByVal NameIDXml As XmlElement, ByVal SessionIndex As String, Optional ByVal IsPrincipal As Boolean = True)
		m_globals = siGlobs
		m_sp = siGlobs.objEngine.orgEngine.InstGetSAMLSP()
		m_idp = siGlobs.objEngine.orgEngine.InstGetSAMLIdP(IdPID)
		m_nameidxml = NameIDXml
		m_sessionindex = SessionIndex
		m_isprincipal = IsPrincipal
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Send a single-logout request to the first enabled SLO endpoint whose binding
	''' we can handle.
	''' </summary>
	''' <returns>True if the request was successfully sent</returns>
	''' -----------------------------------------------------------------------------
	Public Function SendLogoutRequestAsync() As Boolean
		' Do we have a service provider and identity provider to use?
		If m_sp IsNot Nothing Then
			If m_idp IsNot Nothing Then

				' Try to find an enabled single-logout endpoint whose binding we can handle
				Dim myendpoint As EndpointInformation = m_idp.SingleLogoutEndpoints.Find( _
				  Function(endpoint As EndpointInformation) endpoint.Enabled AndAlso _
				    (endpoint.Binding = BindingTypes.HTTPPost OrElse endpoint.Binding = BindingTypes.HTTPRedirect))

				If myendpoint IsNot Nothing Then
					' Build and sign the logout request
					Dim myrequest As LogoutRequest = BuildLogoutRequest(myendpoint)
					Dim requestxml As XmlElement = myrequest.ToXml

					' Load our signing cert and key
					Dim signingcert As CertificateInformation = m_sp.getFirstSigningCertificate(True)
					Dim mycert As X509Certificate2 = Nothing
					Dim mykey As AsymmetricAlgorithm = Nothing
					If signingcert IsNot Nothing Then
						mycert = signingcert.Cert
						mykey = mycert.PrivateKey
					End If

					' Record message ID for later IN_RESPONSE_TO comparison
					m_globals.objEngine.SAMLSaveMessageReference(myrequest.ID, SAMLMessageReferenceTypes.LOGOUT_REQUEST, DateTime.MinValue)

					' Use digest and signature algorithms based on the cert we'll be using
					Dim DigestAlg As String = String.Empty
					Dim SigAlg As String = String.Empty
					SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(mycert, DigestAlg, SigAlg)

					Select Case myendpoint.Binding
						Case BindingTypes.HTTPPost
							If mykey IsNot Nothing Then SAMLMessageSignature.Generate(requestxml, mykey, mycert, Nothing, DigestAlg, SigAlg)
							m_globals.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, String.Format( _
							  "LogoutRequestGenerator.SendLogoutRequestAsync: Sending logout request with ID '{0}' to IdP endpoint '{1}' using HTTP-POST", _
							  myrequest.ID, myendpoint.EndPoint.ToString))
							HTTPPostBinding.SendRequest(m_globals.MyResponse, myendpoint.EndPoint.ToString, requestxml, BuildRelayState())
							Return True

						Case BindingTypes.HTTPRedirect
							m_globals.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, String.Format( _
							  "LogoutRequestGenerator.SendLogoutRequestAsync: Sending logout request with ID '{0}' to IdP endpoint '{1}' using HTTP-Redirect", _
							  myrequest.ID, myendpoint.EndPoint.ToString))
							HTTPRedirectBinding.SendRequest(m_globals.MyResponse, myendpoint.EndPoint.ToString, requestxml, BuildRelayState(), mykey, SigAlg)
							Return True

						Case Else
							m_globals.objDebug.Log(DebugLevels.dlComments, String.Format( _
							  "LogoutRequestGenerator.SendLogoutRequestAsync: Unsupported single logout service endpoint binding type '{0}'", _
							  myendpoint.Binding))
					End Select

				Else
					m_globals.objDebug.Log(DebugLevels.dlComments, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to determine Identity Provider single logout service endpoint")
				End If

			Else
				m_globals.objDebug.Log(DebugLevels.dlComments, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to load Identity Provider info")
			End If
		Else
			m_globals.objDebug.Log(DebugLevels.dlComments, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to load Service Provider info")
		End If
		Return False
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Build a single logout request
	''' </summary>
	''' <param name="destination">Destination single logout service</param>
	''' <returns>A logout request</returns>
	''' -----------------------------------------------------------------------------
	Protected Function BuildLogoutRequest(ByVal destination As EndpointInformation) As LogoutRequest
		Dim logoutrequest As New LogoutRequest

		' We are the issuer (the first Service Provider that will be authenticated with)
		logoutrequest.Issuer = New Issuer(m_sp.EntityID)

		' We set the request's destination to the Identity Provider's single logout service
		logoutrequest.Destination = destination.EndPoint.ToString()

		' Do I have any encryption certificates? If so, encrypt the name ID element
		Dim encCert As CertificateInformation = m_idp.getFirstEncryptionCertificate(True)

		If encCert IsNot Nothing Then
			logoutrequest.EncryptedID = New EncryptedID(New NameID(m_nameidxml), encCert.Cert.PublicKey.Key, New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#aes256-cbc"), Nothing)

		Else
			logoutrequest.NameID = New NameID(m_nameidxml)
		End If

		If Not String.IsNullOrEmpty(m_sessionindex) Then logoutrequest.SessionIndexes.Add(New SessionIndex(m_sessionindex))

		' Indicate whether the logout is requested as a principal or administrator
		If m_isprincipal Then
			logoutrequest.Reason = "urn:oasis:names:tc:SAML:2.0:logout:user"
		Else
			logoutrequest.Reason = "urn:oasis:names:tc:SAML:2.0:logout:admin"
		End If

		Return logoutrequest
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Generate relay state info for the logout request
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Function BuildRelayState() As String
		Return "orgid=" & m_globals.objUser.InstID
	End Function
End Class
End Namespace
