-- Integration database (PostgreSQL). Each stored procedure that the library, CommonLib and the
-- example call is a function of the same name; stubs/SqlServerStandIn runs them for SqlClient.

CREATE TABLE InterfaceParameters (
    Interface_Id     int  NOT NULL,
    Integration_Type int  NOT NULL,
    Parameters_XML   text NOT NULL,
    PRIMARY KEY (Interface_Id, Integration_Type)
);

CREATE TABLE ErrorDescription (
    Resp_Code        varchar(50) NOT NULL,
    Integration_Type int         NOT NULL,
    Error_Desc       text        NOT NULL,
    PRIMARY KEY (Resp_Code, Integration_Type)
);

-- One row a caller's request; Status 1 registered, 2 processing, 3 completed.
CREATE TABLE IntegraRequest (
    Request_Id           serial PRIMARY KEY,
    Interface_Mode       int       NOT NULL,
    Request_XML          text      NOT NULL,
    Status               int       NOT NULL DEFAULT 1,
    Request_Time         timestamp NOT NULL DEFAULT now(),
    Request_ProcessTime  timestamp,
    Request_CompleteTime timestamp
);

-- XML_Type 2: the message sent to the bank; 1: the reply given to the caller.
CREATE TABLE RequestResponseXML (
    Id         serial PRIMARY KEY,
    Request_Id int       NOT NULL REFERENCES IntegraRequest,
    XML_Type   int       NOT NULL,
    XML_Text   text      NOT NULL,
    Saved_Time timestamp NOT NULL DEFAULT now()
);

CREATE FUNCTION UspGetInterfaceParametersXML(InterfaceID int, Integration_Type int) RETURNS SETOF text
LANGUAGE sql AS $$
    SELECT Parameters_XML FROM InterfaceParameters WHERE Interface_Id = $1 AND InterfaceParameters.Integration_Type = $2
$$;

CREATE FUNCTION UspGetErrorDesc(RespCode text, integrationtype int) RETURNS SETOF text
LANGUAGE sql AS $$
    SELECT Error_Desc FROM ErrorDescription WHERE Resp_Code = $1 AND Integration_Type = $2
$$;

-- Amount of the latest successful hold (RefNo) or hold change (TransactionId) for the reference.
CREATE FUNCTION uspGetPreviousAmountHold(RefNo text) RETURNS SETOF text
LANGUAGE sql AS $$
    SELECT (xpath('/*/Data/Amount/text()', r.Request_XML::xml))[1]::text
    FROM IntegraRequest r
    JOIN RequestResponseXML x ON x.Request_Id = r.Request_Id AND x.XML_Type = 1
    WHERE ((r.Interface_Mode = 4 AND (xpath('/*/Data/RefNo/text()', r.Request_XML::xml))[1]::text = $1)
        OR (r.Interface_Mode = 26 AND (xpath('/*/Data/TransactionId/text()', r.Request_XML::xml))[1]::text = $1))
      AND (xpath('/*/Data/Status/text()', x.XML_Text::xml))[1]::text = 'S'
    ORDER BY x.Id DESC
    LIMIT 1
$$;

CREATE FUNCTION UspUpdateRequestStatusByReqId(Request_Id int, Status int, ColumnName text) RETURNS SETOF int
LANGUAGE sql AS $$
    UPDATE IntegraRequest
    SET Status = $2,
        Request_ProcessTime  = CASE WHEN $3 = 'Request_ProcessTime'  THEN now() ELSE Request_ProcessTime END,
        Request_CompleteTime = CASE WHEN $3 = 'Request_CompleteTime' THEN now() ELSE Request_CompleteTime END
    WHERE IntegraRequest.Request_Id = $1
    RETURNING IntegraRequest.Request_Id
$$;

CREATE FUNCTION UspSaveRequestResponseXML(Request_Id int, XML_Type int, XML_Text text) RETURNS SETOF int
LANGUAGE sql AS $$
    INSERT INTO RequestResponseXML (Request_Id, XML_Type, XML_Text) VALUES ($1, $2, $3) RETURNING Id
$$;

-- Registers a caller's request and gives its new Request_Id.
CREATE FUNCTION UspRegisterRequest(Interface_Mode int, Request_XML text) RETURNS SETOF int
LANGUAGE sql AS $$
    INSERT INTO IntegraRequest (Interface_Mode, Request_XML) VALUES ($1, $2) RETURNING Request_Id
$$;

-- Default parameters of the bank message builders (integration type 7). Each length covers its
-- value: AcctIdLen the longest account number, PUPart1Len DCCID/Reasoncode.
INSERT INTO InterfaceParameters (Interface_Id, Integration_Type, Parameters_XML)
SELECT mode, 7,
       '<Parameters><STANLen>12</STANLen><AcctIdBankidPrefix>01</AcctIdBankidPrefix><AcctIdBankidLen>4</AcctIdBankidLen>'
    || '<AcctIdBranchPrefix>22</AcctIdBranchPrefix><AcctIdBranchLen>4</AcctIdBranchLen><AcctIdLen>16</AcctIdLen>'
    || '<TransactionType>' || transaction_type || '</TransactionType><AccountType1>10</AccountType1><AccountType2>00</AccountType2>'
    || '<FunctionCode>' || function_code || '</FunctionCode><AcquirerID>504993</AcquirerID><DCCID>LOS</DCCID>'
    || '<Reasoncode>R01</Reasoncode><PUPart1Len>10</PUPart1Len><PUReasonCodeLen>4</PUReasonCodeLen></Parameters>'
FROM (VALUES (3, '31', '200'), (4, '00', '100'), (5, '00', '100'), (6, '40', '200'), (26, '00', '100'))
     AS p(mode, transaction_type, function_code);

INSERT INTO ErrorDescription (Resp_Code, Integration_Type, Error_Desc) VALUES
    ('000', 7, 'Success'),
    ('COMMUNICATIONFAILED', 7, 'Communication with the core-banking service failed.'),
    ('XMLTRANSFORMATION', 7, 'The reply of the core-banking service could not be read.'),
    ('114', 7, 'No such account.'),
    ('116', 7, 'Insufficient funds.');
